Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Keeps one password in dtArchivio (column Password, row 0) and stores it, Rijndael-encrypted, in
''' an XML file under the local application data folder. EncryptFile makes a fresh key and IV on the
''' shared Rijndael instance, encrypts the password's UTF-8 bytes, and saves the ciphertext beside
''' the key and IV, which CriptaChiavi joins and byte-swaps. DecryptFile creates the Password column
''' and row, reads the file if present, lets DecriptaChiavi undo the swaps into the key and IV
''' fields, then decrypts. EncryptFile needs that column and row, so DecryptFile runs first.
''' </summary>
Public Class GestioneSicurezza

    Private ReadOnly FunzioniFiles As New GestioneFiles
    ''' <summary>
    ''' Shared by every instance, so a GenerateKey call from any instance replaces the Key and IV
    ''' the others read.
    ''' </summary>
    Private Shared myRijndael As New RijndaelManaged
    Private key As Byte()
    Private IV As Byte()

    Public ReadOnly Property SecurityFile As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\sfpnfgc.dll"
        End Get
    End Property

    Public Property dtArchivio As New DataTable

    Private Function DecriptaStringa(EncryptArray As Byte()) As Byte()
        Dim Trasformazione As ICryptoTransform = myRijndael.CreateDecryptor(key, IV)
        Dim Array As Byte() = New Byte(EncryptArray.Length) {}
        Array = EncryptArray
        Return Trasformazione.TransformFinalBlock(Array, 0, Array.Length)
    End Function

    Public Sub DecryptFile()
        dtArchivio.Columns.Add("Password", GetType(String))
        dtArchivio.Rows.Add()
        ' With no file, dtArchivio keeps its single row with Password left DBNull.
        If FunzioniFiles.File.TestaEsistenza(SecurityFile) Then
            ' Carichiamo il file XML
            Dim DLLPwd As New DataSet
            Dim dt As New DataTable
            DLLPwd.ReadXml(SecurityFile)
            dt = DLLPwd.Tables(0)
            DLLPwd.Tables.Clear()
            DLLPwd.Dispose()

            ' Only the lengths matter here, because DecriptaChiavi overwrites both buffers,
            ' filling key first and putting the remaining bytes into IV.
            key = myRijndael.Key
            IV = myRijndael.IV

            DecriptaChiavi(CType(dt.Rows(0)("A1B"), Byte()))
            Dim Codifica As New UTF8Encoding()
            dtArchivio.Rows(0).Item("Password") = Codifica.GetString(DecriptaStringa(CType(dt.Rows(0)("A1A"), Byte())))
        End If
    End Sub

    Private Sub DecriptaChiavi(ChiaveCriptata As Byte())
        ' Replays CriptaChiavi's ten swaps in reverse order, and each swap undoes itself, so the
        ' original layout comes back. Example: CriptaChiavi moves a key byte from 2 to 7, and here
        ' 7 goes to 21, then 18, then back to 2.
        Dim a As Byte = ChiaveCriptata(41)
        ChiaveCriptata(41) = ChiaveCriptata(31)
        ChiaveCriptata(31) = a

        a = ChiaveCriptata(21)
        ChiaveCriptata(21) = ChiaveCriptata(7)
        ChiaveCriptata(7) = a

        a = ChiaveCriptata(31)
        ChiaveCriptata(31) = ChiaveCriptata(25)
        ChiaveCriptata(25) = a

        a = ChiaveCriptata(4)
        ChiaveCriptata(4) = ChiaveCriptata(25)
        ChiaveCriptata(25) = a

        a = ChiaveCriptata(33)
        ChiaveCriptata(33) = ChiaveCriptata(19)
        ChiaveCriptata(19) = a

        a = ChiaveCriptata(37)
        ChiaveCriptata(37) = ChiaveCriptata(2)
        ChiaveCriptata(2) = a

        a = ChiaveCriptata(15)
        ChiaveCriptata(15) = ChiaveCriptata(37)
        ChiaveCriptata(37) = a

        a = ChiaveCriptata(24)
        ChiaveCriptata(24) = ChiaveCriptata(15)
        ChiaveCriptata(15) = a

        a = ChiaveCriptata(21)
        ChiaveCriptata(21) = ChiaveCriptata(18)
        ChiaveCriptata(18) = a

        a = ChiaveCriptata(18)
        ChiaveCriptata(18) = ChiaveCriptata(2)
        ChiaveCriptata(2) = a

        Dim i As Integer = 0
        For Each byt As Byte In ChiaveCriptata
            ' Bytes past the key length go to IV; with the default 32-byte key and 16-byte IV,
            ' position 40 lands in IV(8).
            If i > key.Length - 1 Then
                IV(i - key.Length) = byt
            Else
                key(i) = byt
            End If
            i += 1
        Next

    End Sub

    Public Sub EncryptFile()
        ' A new key and IV on every save, so the file always holds the pair its ciphertext needs.
        myRijndael.GenerateKey()
        myRijndael.GenerateIV()
        key = myRijndael.Key
        IV = myRijndael.IV

        Dim Codifica As New UTF8Encoding()

        Dim dt As New DataTable
        With dt.Columns
            .Add("A1A", GetType(Object))
            .Add("A1B", GetType(Object))
        End With

        dt.Rows.Add()
        With dt.Rows(0)
            .Item("A1A") = CriptaStringa(Codifica.GetBytes(dtArchivio.Rows(0).Item("Password").ToString()))
            .Item("A1B") = CriptaChiavi(key, IV)
        End With

        Dim DLL As New DataSet
        With DLL
            .Tables.Add(dt)
            ' Writing the schema keeps the column definitions in the file for the later ReadXml.
            .WriteXml(SecurityFile, XmlWriteMode.WriteSchema)
        End With

    End Sub
    Private Function CriptaStringa(sourceBytes As Byte()) As Byte()
        Dim Trasformazione As ICryptoTransform = myRijndael.CreateEncryptor(key, IV)
        Dim Array As Byte() = New Byte(sourceBytes.Length) {}
        Array = sourceBytes
        Return Trasformazione.TransformFinalBlock(Array, 0, Array.Length)
    End Function
    Private Function CriptaChiavi(Key As Array, IV As Array) As Array
        ' Key bytes come first, then IV: 32 + 16 = 48 bytes by default, enough for the highest
        ' swapped index, 41.
        Dim Dato As Byte() = New Byte((Key.Length + IV.Length) - 1) {}
        Dim a As Integer = 0
        For Each byt As Byte In Key
            Dato(a) = byt
            a += 1
        Next
        For Each byt As Byte In IV
            Dato(a) = byt
            a += 1
        Next

        Dim b As Byte = Dato(18)
        Dato(18) = Dato(2)
        Dato(2) = b

        b = Dato(21)
        Dato(21) = Dato(18)
        Dato(18) = b

        b = Dato(24)
        Dato(24) = Dato(15)
        Dato(15) = b

        b = Dato(15)
        Dato(15) = Dato(37)
        Dato(37) = b

        b = Dato(37)
        Dato(37) = Dato(2)
        Dato(2) = b

        b = Dato(33)
        Dato(33) = Dato(19)
        Dato(19) = b

        b = Dato(4)
        Dato(4) = Dato(25)
        Dato(25) = b

        b = Dato(31)
        Dato(31) = Dato(25)
        Dato(25) = b

        b = Dato(21)
        Dato(21) = Dato(7)
        Dato(7) = b

        b = Dato(41)
        Dato(41) = Dato(31)
        Dato(31) = b
        Return Dato
    End Function

End Class

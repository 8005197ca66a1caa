''' <summary>
''' Collects the program's fixed settings into six groups, each held in a field created with the
''' ConstantsClass instance and returned by a read-only property, so repeated reads of one instance
''' give the same group object. The application, site, message, description and key groups return
''' literal values on every read and keep no state. The screen group instead computes its scale
''' factors from the primary screen size each time it is read.
''' </summary>
Public Class ConstantsClass

    Private _Application As New ApplicationClass
    Private _Site As New SiteClass
    Private _Messages As New MessagesClass
    Private _Key As New KeyClass
    Private _StandardDescriptions As New StandardDescriptionsClass
    Private _Screen As New ScreenClass

    Public ReadOnly Property Application() As ApplicationClass
        Get
            ' Assigning to the property name sets the getter's result. The field is never
            ' reassigned in this class, so every read yields the object built at construction.
            Application = _Application

        End Get
    End Property

    Public ReadOnly Property Site() As SiteClass
        Get
            Site = _Site
        End Get
    End Property

    Public ReadOnly Property Messages() As MessagesClass
        Get
            Messages = _Messages
        End Get
    End Property

    Public ReadOnly Property Key() As KeyClass
        Get
            Key = _Key
        End Get
    End Property

    Public ReadOnly Property StandardDescriptions() As StandardDescriptionsClass
        Get
            StandardDescriptions = _StandardDescriptions
        End Get
    End Property

    Public ReadOnly Property Screen() As ScreenClass
        Get
            ' The brackets only escape the identifier; the assignment still sets the getter's
            ' result, as in the other properties.
            [Screen] = _Screen
        End Get
    End Property

End Class

Public Class ApplicationClass
    ''' <summary>
    ''' Returns the literal 30 on each read. The class holds no field, so nothing at run time
    ''' changes this value.
    ''' </summary>
    Public ReadOnly Property GiorniValiditaTrial() As Integer
        Get
            'Assegnazione predefinita in caso di cadute di Tensione improvvisa e mancata esecuzione del MAIN
            GiorniValiditaTrial = 30

        End Get
    End Property
    Public ReadOnly Property NomeSoftware() As String
        Get
            ' NomeSoftware and SiteClass.ArchiviPath return the same text but are separate
            ' literals, so editing one leaves the other unchanged.
            NomeSoftware = "obnodex4pay"

        End Get
    End Property

    Public ReadOnly Property Versione() As String
        Get
            ' Versione is a text range of years rather than a number, and the release number is
            ' kept apart in Release, also as text, so comparing releases needs parsing.
            Versione = "2006-2023"
        End Get
    End Property

    Public ReadOnly Property Release() As String
        Get
            Release = "6.4"
        End Get
    End Property
End Class

Public Class SiteClass
    Public ReadOnly Property WebUrl() As String
        Get
            WebUrl = "www.vendor.example"
        End Get
    End Property

    Public ReadOnly Property WebSupport() As String
        Get
            WebSupport = "support@vendor.example"
        End Get
    End Property

    Public ReadOnly Property ArchiviPath() As String
        Get
            ArchiviPath = "obnodex4pay"
        End Get
    End Property
End Class

''' <summary>
''' Each property returns a fixed integer code. The numbers do not follow declaration order
''' (Connessione is 102, declared after EliminaRigaGrid at 103), so read each code from its own
''' property and never infer it from position.
''' </summary>
Public Class MessagesClass
    Public ReadOnly Property Attenzione() As Integer
        Get
            Attenzione = 101
        End Get
    End Property
    Public ReadOnly Property EliminaRigaGrid() As Integer
        Get
            EliminaRigaGrid = 103
        End Get
    End Property
    Public ReadOnly Property Connessione() As Integer
        Get
            Connessione = 102
        End Get
    End Property

    ''' <summary>
    ''' The three attachment codes run consecutively from 846 to 848.
    ''' </summary>
    Public ReadOnly Property AllegatiSearch() As Integer
        Get
            AllegatiSearch = 846
        End Get
    End Property

    Public ReadOnly Property AllegatiScan() As Integer
        Get
            AllegatiScan = 847
        End Get
    End Property

    Public ReadOnly Property AllegatiOpen() As Integer
        Get
            AllegatiOpen = 848
        End Get
    End Property


End Class

''' <summary>
''' Some of these codes share names with ToolbarFunctionClass aliases but not their values: Nuovo
''' here is 21, while ToolbarFunctionClass.Nuovo equals New, which is 1, so the two sets are not
''' interchangeable.
''' </summary>
Public Class StandardDescriptionsClass
    Public ReadOnly Property Versione() As Integer
        Get
            ' Versione here is an Integer, unlike the String property of the same name in
            ' ApplicationClass.
            Versione = 1
        End Get
    End Property
    Public ReadOnly Property OK() As Integer
        Get
            OK = 19
        End Get
    End Property
    Public ReadOnly Property Annulla() As Integer
        Get
            Annulla = 9
        End Get
    End Property
    Public ReadOnly Property Help() As Integer
        Get
            Help = 3
        End Get
    End Property

    Public ReadOnly Property Nuovo() As Integer
        Get
            Nuovo = 21
        End Get
    End Property

    Public ReadOnly Property Salva() As Integer
        Get
            Salva = 22
        End Get
    End Property

    Public ReadOnly Property Abbandona() As Integer
        Get
            Abbandona = 23
        End Get
    End Property

    Public ReadOnly Property Elimina() As Integer
        Get
            Elimina = 24
        End Get

    End Property

    Public ReadOnly Property Trova() As Integer
        Get
            Trova = 25
        End Get

    End Property

    ''' <summary>
    ''' The navigation codes run consecutively from 754 for Primo to 757 for Ultimo, apart from the
    ''' 21 to 25 run used by Nuovo through Trova.
    ''' </summary>
    Public ReadOnly Property Primo() As Integer
        Get
            Primo = 754
        End Get

    End Property

    Public ReadOnly Property Precedente() As Integer
        Get
            Precedente = 755
        End Get

    End Property

    Public ReadOnly Property Successivo() As Integer
        Get
            Successivo = 756
        End Get

    End Property

    Public ReadOnly Property Ultimo() As Integer
        Get
            Ultimo = 757
        End Get

    End Property

    Public ReadOnly Property Video() As Integer
        Get
            Video = 26
        End Get

    End Property

    Public ReadOnly Property Stampa() As Integer
        Get
            Stampa = 27
        End Get

    End Property

    Public ReadOnly Property ExportExcelForm() As Integer
        Get
            ExportExcelForm = 790
        End Get

    End Property

    Public ReadOnly Property Elaborazione() As Integer
        Get
            Elaborazione = 893
        End Get

    End Property

End Class

''' <summary>
''' Maps each action to a System.Windows.Forms.Keys function key; F2, F6 and F7 are not assigned
''' here.
''' </summary>
Public Class KeyClass
    Public ReadOnly Property Help() As Keys
        Get
            Help = Keys.F1
        End Get
    End Property

    Public ReadOnly Property Ricerca() As Keys
        Get
            Ricerca = Keys.F3
        End Get
    End Property

    Public ReadOnly Property Nuovo() As Keys
        Get
            Nuovo = Keys.F4
        End Get
    End Property

    Public ReadOnly Property Salva() As Keys
        Get
            Salva = Keys.F5
        End Get
    End Property

    Public ReadOnly Property Abbandona() As Keys
        Get
            Abbandona = Keys.F8
        End Get
    End Property

    Public ReadOnly Property Elimina() As Keys
        Get
            Elimina = Keys.F9
        End Get
    End Property

End Class

''' <summary>
''' Each factor divides the primary screen's bounds by a 1024 by 768 base, and VB's / yields a
''' Double, so a 1920 by 1080 screen gives 1.875 for width and 1.40625 for height.
''' </summary>
Public Class ScreenClass

    Public ReadOnly Property Width_FattoreMoltiplicativo() As Double
        Get
            Width_FattoreMoltiplicativo = My.Computer.Screen.Bounds.Width / 1024
        End Get
    End Property

    Public ReadOnly Property Height_FattoreMoltiplicativo() As Double
        Get
            Height_FattoreMoltiplicativo = My.Computer.Screen.Bounds.Height / 768
        End Get
    End Property

End Class

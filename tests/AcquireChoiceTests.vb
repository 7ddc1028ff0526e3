''' <summary>
''' Checks that Form1 keeps the acquire choice in the AcquireFile DWORD under
''' HKCU\Software\Quabetra\kview between starts. Each test either seeds the value with StoreChoice
''' or lets Form1_Load write first-run defaults, then shows a fresh form and checks the label and
''' both buttons. Button2 stores 1 (File Import), Button1 stores 0 (Scanning), and a later form must
''' show the same choice.
''' </summary>
Public Class AcquireChoiceTests

    Private Const KviewKey As String = "Software\Quabetra\kview"

    ' Each test begins as a first run; the form is shown as the program shows it, which runs Form1_Load.
    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Quabetra", False)
    End Sub

    ''' <summary>
    ''' Show returns at once, after Load has run, so the caller can inspect the form and then
    ''' dispose it through Using.
    ''' </summary>
    Private Shared Function ShowForm1() As Form1
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Controls are looked up by name among the form's top-level controls only.
    ''' </summary>
    Private Shared Sub AssertShows(ByVal form As Form1, ByVal label As String, ByVal button1Enabled As Boolean, ByVal button2Enabled As Boolean)
        Assert.Equal(label, form.Controls("Label1").Text)
        Assert.Equal(button1Enabled, form.Controls("Button1").Enabled)
        Assert.Equal(button2Enabled, form.Controls("Button2").Enabled)
    End Sub

    ' Under Mono an open key keeps its own copy of the values, so each key is closed after use.
    Private Shared Sub StoreChoice(ByVal value As Integer)
        Using kview As RegistryKey = Registry.CurrentUser.CreateSubKey(KviewKey)
            kview.SetValue("AcquireFile", value, RegistryValueKind.DWord)
        End Using
    End Sub

    ''' <summary>
    ''' The kview key must already exist; a DWORD comes back as a boxed Integer, which compares
    ''' equal to 0 or 1.
    ''' </summary>
    Private Shared Function StoredChoice() As Object
        Using kview As RegistryKey = Registry.CurrentUser.OpenSubKey(KviewKey)
            Return kview.GetValue("AcquireFile")
        End Using
    End Function

    <Fact>
    Public Sub FirstRunStoresScanning()
        ' The form is created first so that its Load has written the key before OpenSubKey runs.
        Using form As Form1 = ShowForm1(), kview As RegistryKey = Registry.CurrentUser.OpenSubKey(KviewKey)
            Assert.Equal(RegistryValueKind.DWord, kview.GetValueKind("AcquireFile"))
            Assert.Equal(0, kview.GetValue("AcquireFile"))
            Assert.Equal("", kview.GetValue("AcquireFolder"))
            AssertShows(form, "Currently Selected: Scanning", False, True)
        End Using
    End Sub

    <Fact>
    Public Sub LoadShowsTheStoredChoice()
        StoreChoice(1)
        Using form As Form1 = ShowForm1()
            AssertShows(form, "Currently Selected: File Import", True, False)
        End Using
        ' 5 is neither 0 nor 1, so the label keeps its plain text and both buttons stay enabled.
        StoreChoice(5)
        Using form As Form1 = ShowForm1()
            AssertShows(form, "Current Setting:", True, True)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonsStoreTheChoiceForTheNextStart()
        Using form As Form1 = ShowForm1()
            CType(form.Controls("Button2"), Button).PerformClick()
            Assert.Equal(1, StoredChoice())
            AssertShows(form, "Currently Selected: File Import", True, False)
        End Using
        ' A second form stands for the next start and must pick up the 1 written by the first.
        Using form As Form1 = ShowForm1()
            AssertShows(form, "Currently Selected: File Import", True, False)
            CType(form.Controls("Button1"), Button).PerformClick()
            Assert.Equal(0, StoredChoice())
            AssertShows(form, "Currently Selected: Scanning", False, True)
        End Using
    End Sub
End Class

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1's public registry helpers against a scratch key, on success and on failure, where
''' each failing call shows an "Error: ..." box and returns "" or False.
''' </summary>
Public Class RegistryCallsTests

    ''' <summary>
    ''' The key sits under the Quabetra tree that AcquireChoiceTests deletes, which is why parallel
    ''' test runs are turned off for the assembly.
    ''' </summary>
    Private Const TestKey As String = "Software\Quabetra\RegistryCallsTests"
    Private ReadOnly hkcu As RegistryKey = Registry.CurrentUser
    Private ReadOnly titles As New List(Of String)
    ''' <summary>
    ''' Receives the typed value that ReadRegistryValue hands back alongside its string result.
    ''' </summary>
    Private raw As Object

    Public Sub New()
        ' Clears any leftover from an earlier run; False means no error if the key is absent.
        hkcu.DeleteSubKeyTree(TestKey, False)
    End Sub

    ' Closes each modal MessageBox titled "Error: ..." as it opens, and keeps its title.
    Private Function CloseErrorBoxes() As Timer
        ' This Timer raises Tick from the message loop, which a modal box keeps running, so the
        ' box closes while the call that opened it is still waiting.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    ' The list is a copy, because closing a form changes OpenForms
                                    ' during the loop.
                                    For Each open As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If open.Text.StartsWith("Error: ") Then
                                            titles.Add(open.Text)
                                            open.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Return closer
    End Function

    <Fact>
    Public Sub PublicCallsRoundTripThroughTheRegistry()
        Using form As New Form1(), closer As Timer = CloseErrorBoxes()
            ' Both Nested and Inner are created by the one call.
            Assert.True(form.CreateRegistrySubKey(hkcu, TestKey & "\Nested\Inner", RegistryKeyPermissionCheck.Default))
            Assert.NotNull(hkcu.OpenSubKey(TestKey & "\Nested\Inner"))

            Assert.True(form.WriteSubKeyValue(hkcu, TestKey & "\Values", "Count", 7, RegistryValueKind.DWord))
            Assert.True(form.WriteSubKeyValue(hkcu, TestKey & "\Values", "Folder", "C:\Images", RegistryValueKind.String))
            ' The DWORD 7 comes back as the string "7", while raw holds the Integer 7.
            Assert.Equal("7", form.ReadRegistryValue(hkcu, TestKey & "\Values", "Count", raw))
            Assert.Equal(7, raw)
            Assert.Equal("C:\Images", form.ReadRegistryValue(hkcu, TestKey & "\Values", "Folder", raw))

            Assert.True(form.DeleteSubKeyValue(hkcu, TestKey & "\Values", "Folder"))
            Assert.Null(hkcu.OpenSubKey(TestKey & "\Values").GetValue("Folder"))
            ' Only Inner goes; Nested is removed by the DeleteSubKeyTree after the Using block.
            Assert.True(form.DeleteRegistrySubKey(hkcu, TestKey & "\Nested\Inner"))
            Assert.Null(hkcu.OpenSubKey(TestKey & "\Nested\Inner"))
        End Using
        hkcu.DeleteSubKeyTree(TestKey, False)
    End Sub

    <Fact>
    Public Sub FailuresShowAnErrorAndReturnEmptyOrFalse()
        ' Parent gets a child so that deleting Parent alone fails.
        hkcu.CreateSubKey(TestKey & "\Parent\Child").Close()
        Using form As New Form1(), closer As Timer = CloseErrorBoxes()
            Assert.Equal("", form.ReadRegistryValue(hkcu, TestKey & "\Missing", "Count", raw))
            Assert.Equal("", form.ReadRegistryValue(hkcu, TestKey, "Missing", raw))
            Assert.False(form.DeleteSubKeyValue(hkcu, TestKey, "Missing"))
            Assert.False(form.DeleteRegistrySubKey(hkcu, TestKey & "\Parent"))
            Assert.False(form.DeleteRegistrySubKey(hkcu, TestKey & "\Missing"))
        End Using
        ' One title per failing call, in call order; a missing key and a missing value give the
        ' same title.
        Assert.Equal({"Error: Reading Registry Value", "Error: Reading Registry Value", "Error: Deleting SubKey Value",
                      "Error: Deleting SubKey", "Error: Deleting SubKey"}, titles)
        ' The failed delete left Parent and its child in place.
        Assert.NotNull(hkcu.OpenSubKey(TestKey & "\Parent\Child"))
        hkcu.DeleteSubKeyTree(TestKey, False)
    End Sub
End Class

' Keeps a per-user acquisition-mode setting in the registry and lets the user switch it between
' scanning and file import. On load the form makes sure the settings subkey exists, seeds defaults
' when AcquireFile is absent, and disables the button for the mode already stored. The two buttons
' then rewrite AcquireFile as 0 or 1 and swap which button is enabled. The general read, create,
' write and delete helpers report failures in a message box instead of throwing.
Imports Microsoft.Win32

Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim acquireTypeRegKey As RegistryKey

        Dim settingsValue As String
        ' If the subkey is missing, OpenSubKey returns Nothing and GetValue raises a null
        ' reference, so each Catch creates the key and retries. The inner fallback creates the
        ' parent before the child.
        Try
            acquireTypeRegKey = Registry.CurrentUser.OpenSubKey("Software\\Quabetra\\kview", True)
            settingsValue = acquireTypeRegKey.GetValue("AcquireFile", "null")
        Catch myException1 As Exception
            Try
                Registry.CurrentUser.CreateSubKey("Software\\Quabetra\\kview").Close()
                acquireTypeRegKey = Registry.CurrentUser.OpenSubKey("Software\\Quabetra\\kview", True)
                settingsValue = acquireTypeRegKey.GetValue("AcquireFile", "null")
            Catch myException2 As Exception
                Registry.CurrentUser.CreateSubKey("Software\\Quabetra").Close()
                Registry.CurrentUser.CreateSubKey("Software\\Quabetra\\kview").Close()
                acquireTypeRegKey = Registry.CurrentUser.OpenSubKey("Software\\Quabetra\\kview", True)
                settingsValue = acquireTypeRegKey.GetValue("AcquireFile", "null")
            End Try
        End Try

        ' The "null" default means AcquireFile is absent, which is treated as a first run.
        If (settingsValue = "null") Then
            acquireTypeRegKey.SetValue("AcquireFile", "0", RegistryValueKind.DWord)
            acquireTypeRegKey.SetValue("AcquireFolder", "")
            Button1.Enabled = False
            Label1.Text = "Currently Selected: Scanning"
        Else
            If (settingsValue = "0") Then
                Button1.Enabled = False
                Label1.Text = "Currently Selected: Scanning"
            ElseIf (settingsValue = "1") Then
                Button2.Enabled = False
                Label1.Text = "Currently Selected: File Import"
            End If
        End If

        acquireTypeRegKey.Close()
    End Sub

    ''' <summary>
    ''' Returns the value as text and also hands back the raw object through oNameValue. A missing
    ''' subkey, or a missing value (whose Nothing fails in ToString), shows an error and returns "".
    ''' </summary>
    Public Function ReadRegistryValue(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal sKeyName As String, ByRef oNameValue As Object) As String
        Dim SubKey As RegistryKey
        Dim oReturn As String = ""
        Try
            SubKey = MainKey.OpenSubKey(sKey, True)
            If SubKey Is Nothing Then Throw New Exception("The Registry SubKey provided doesnt exist!")
            oNameValue = SubKey.GetValue(sKeyName)
            SubKey.Close()
            oReturn = oNameValue.ToString
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: Reading Registry Value", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return oReturn
    End Function

    ''' <summary>
    ''' CreateSubKey also opens a key that already exists, so True only means the call did not
    ''' throw.
    ''' </summary>
    Public Function CreateRegistrySubKey(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal KeyPermissions As RegistryKeyPermissionCheck) As Boolean
        Try
            MainKey.CreateSubKey(sKey, KeyPermissions)
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: Creating SubKey", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Public Function WriteSubKeyValue(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal sKeyName As String, ByVal oNameValue As Object, ByVal RegType As RegistryValueKind) As Boolean
        Dim SubKey As RegistryKey
        Try
            SubKey = MainKey.OpenSubKey(sKey, True)
            ' Falls back to creating the subkey so the write succeeds on first use.
            If SubKey Is Nothing Then SubKey = MainKey.CreateSubKey(sKey, Microsoft.Win32.RegistryKeyPermissionCheck.Default)
            SubKey.SetValue(sKeyName, oNameValue, RegType)
            SubKey.Close()

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: Writing Registry Value", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Public Function DeleteSubKeyValue(ByVal MainKey As RegistryKey, ByVal sKey As String, ByVal sKeyName As String) As Boolean
        Try
            Using RegPath As RegistryKey = MainKey.OpenSubKey(sKey, True)
                If (Not (RegPath) Is Nothing) Then                 'Delete Value
                    ' Because throwOnMissingValue is True, a missing value name throws and the
                    ' method returns False after the message.
                    RegPath.DeleteValue(sKeyName, True)
                    Return True
                Else
                    Throw New Exception("The SubKey provided doesnt exist! Please check your entry and try again")
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: Deleting SubKey Value", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Public Function DeleteRegistrySubKey(ByVal MainKey As RegistryKey, ByVal sKey As String) As Boolean
        Try
            ' The subkey is opened only to test that it exists, and the handle is closed before
            ' deletion.
            Dim RegPath As RegistryKey = MainKey.OpenSubKey(sKey, True)
            If (Not (RegPath) Is Nothing) Then                 'Delete SubKey
                RegPath.Close()
                ' DeleteSubKey fails on a key that still has child subkeys, which ends in the
                ' error message and False.
                MainKey.DeleteSubKey(sKey, True)
                Return True
            Else
                Throw New Exception("The SubKey provided doesn't exist. Please check your entry and try again.")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error: Deleting SubKey", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' Relies on Form1_Load having already created the subkey. Writing 0 selects scanning.
        Dim acquireTypeRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\Quabetra\\kview", True)

        acquireTypeRegKey.SetValue("AcquireFile", "0", RegistryValueKind.DWord)
        acquireTypeRegKey.Close()

        ' Disabling the active mode's button keeps the buttons in step with the stored value.
        Button1.Enabled = False
        Button2.Enabled = True
        Label1.Text = "Currently Selected: Scanning"

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ' Writing 1 selects file import, which Form1_Load reads back on the next start.
        Dim acquireTypeRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\Quabetra\\kview", True)

        acquireTypeRegKey.SetValue("AcquireFile", "1", RegistryValueKind.DWord)
        acquireTypeRegKey.Close()

        Button2.Enabled = False
        Button1.Enabled = True
        Label1.Text = "Currently Selected: File Import"

    End Sub
End Class

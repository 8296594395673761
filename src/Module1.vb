' Installs a chosen license file for the application, copying it both into a fixed folder under
' the machine-wide application data directory and into the program's install folder. The install
' folder is read from the registry, first from the native view and then from the 32-bit node,
' falling back to the running executable's own directory. Each copy is made writable and opened to
' the built-in Users group.
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.IO

Module Module1

    ''' <summary>
    ''' The file dialog is a COM-based shell dialog, which needs a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Main()

        Dim program_data As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\Drabera d.o.o.\DrabeRauriranje"
        Dim currentFolder As String
        Try
            Dim val As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Drabera\Fakturiranje\Path", "Path", Nothing)
            If Not val Is Nothing Then
                currentFolder = val.ToString
            Else
                val = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Drabera\Fakturiranje\Path", "Path", Nothing)

                If val IsNot Nothing Then
                    currentFolder = val.ToString
                Else
                    ' Throwing routes a missing value into the same fallback as any registry read
                    ' error.
                    Throw New Exception(String.Empty)
                End If
            End If
        Catch ex As Exception
            Dim str As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase)
            ' CodeBase is a URI, e.g. "file:\C:\App" after GetDirectoryName: the first colon is at
            ' 4, and skipping it plus one separator yields "C:\App".
            Dim schemeEnd As Integer = str.IndexOf(":")
            currentFolder = str.Substring(schemeEnd + 2)
        End Try

        Dim Dialog As New OpenFileDialog
        Dialog.Title = "Molimo odaberite licencu"
        Dialog.Filter = "Licenca |*.license"

        If Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try

                Dim account As IdentityReference = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)

                ' This folder must already exist; any failure here skips the second copy, and the
                ' error goes to the message box.
                IO.File.Copy(Dialog.FileName, program_data & "\Licenca.license", True)
                Dim info = New IO.FileInfo(program_data + "\Licenca.license")
                ' Clearing read-only lets a later run overwrite this file, since File.Copy refuses
                ' a read-only destination.
                info.Attributes = IO.FileAttributes.Normal

                Dim security As System.Security.AccessControl.FileSecurity = info.GetAccessControl
                security.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(account, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
                info.SetAccessControl(security)


                IO.File.Copy(Dialog.FileName, currentFolder & "\Licenca.license", True)
                Dim info2 = New IO.FileInfo(currentFolder + "\Licenca.license")
                info2.Attributes = IO.FileAttributes.Normal

                Dim security2 As System.Security.AccessControl.FileSecurity = info2.GetAccessControl
                security2.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(account, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
                info2.SetAccessControl(security2)
            Catch ex As Exception
                MsgBox("Kopiranje licence nije uspjelo !!!" & vbNewLine & "Opis greške : " & ex.Message, , "Greška")
            End Try
        End If

    End Sub


End Module

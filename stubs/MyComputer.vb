' Stand-in for one member of the Visual Basic runtime that is broken under Mono:
' My.Computer.FileSystem.CopyFile(source, destination, UIOption, UICancelOption) throws
' DirectoryNotFoundException for any file there. Compiled into olivecanw, this FileSystem has that one
' member and copies the file as Windows does.
Imports Microsoft.VisualBasic.FileIO

Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property FileSystem As New FileCopier()
    End Class

    Friend Class FileCopier
        ''' <summary>
        ''' Copies the file and makes the destination folder. Where the destination exists and all dialogs
        ''' are shown, it asks whether to replace it; on No nothing is copied, or OperationCanceledException
        ''' is thrown when onUserCancel says so.
        ''' </summary>
        Public Sub CopyFile(sourceFileName As String, destinationFileName As String, showUI As UIOption, onUserCancel As UICancelOption)
            If showUI = UIOption.AllDialogs AndAlso IO.File.Exists(destinationFileName) Then
                Dim answer = MessageBox.Show("The destination already has a file named """ & IO.Path.GetFileName(destinationFileName) & """." & vbCrLf &
                                             "Replace it?", "Replace file", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If answer = DialogResult.No Then
                    If onUserCancel = UICancelOption.ThrowException Then Throw New OperationCanceledException()
                    Return
                End If
            End If
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(destinationFileName)))
            IO.File.Copy(sourceFileName, destinationFileName, True)
        End Sub
    End Class

End Namespace

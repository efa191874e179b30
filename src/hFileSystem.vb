''' <summary>
''' Shared file system helpers.
''' </summary>
Public Class hFileSystem

    ''' <summary>
    ''' The name of the running program: its entry assembly, else the file it was started from.
    ''' </summary>
    Public Shared ReadOnly Property ApplicationName As String
        Get
            Dim Entry = Reflection.Assembly.GetEntryAssembly
            If Entry IsNot Nothing Then Return Entry.GetName.Name
            Return IO.Path.GetFileNameWithoutExtension(Environment.GetCommandLineArgs(0))
        End Get
    End Property

End Class

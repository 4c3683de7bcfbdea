''' <summary>
''' The host's active document and the drawings that the library opens besides it.
''' </summary>
Public Class Commons1

    ''' <summary>The editor of the active document.</summary>
    Public Shared ReadOnly Property ThisEditor As Bricscad.EditorInput.Editor
        Get
            Return Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    Public Shared Function NewTrans(data As Database) As Transaction
        Return data.TransactionManager.StartTransaction()
    End Function

    ''' <summary>
    ''' A drawing that is open as a document is handed back with that document's database; otherwise
    ''' the file is read into a new side database, and document stays Nothing.
    ''' </summary>
    Public Shared Function OpenDwgAsHiddenDatabase(path As String, ByRef document As Bricscad.ApplicationServices.Document) As Database
        Dim fullPath As String = IO.Path.GetFullPath(path)
        For Each doc As Bricscad.ApplicationServices.Document In Bricscad.ApplicationServices.Application.DocumentManager
            If String.Equals(IO.Path.GetFullPath(doc.Name), fullPath, StringComparison.OrdinalIgnoreCase) Then
                document = doc
                Return doc.Database
            End If
        Next
        Dim data As New Database(False, True)
        data.ReadDwgFile(fullPath, IO.FileShare.Read, True, "")
        Return data
    End Function
End Class

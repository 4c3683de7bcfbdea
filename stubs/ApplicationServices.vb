' Stand-in for BricsCAD's .NET API (Bricscad.ApplicationServices), not the host: the application with
' its open drawings and a few system variables, held in memory.
Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Private Shared ReadOnly variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ATTREQ", CShort(1)}, {"CLAYER", "0"}, {"CMDECHO", CShort(1)}, {"ORTHOMODE", CShort(0)}, {"OSMODE", CShort(4133)}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function GetSystemVariable(name As String) As Object
            If Not variables.ContainsKey(name) Then Throw New Teigha.Runtime.Exception("eInvalidInput: unknown variable " & name)
            Return variables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            GetSystemVariable(name)
            variables(name) = value
        End Sub
    End Class

    ''' <summary>The open drawings; the host starts with one new drawing, which stays the active one.</summary>
    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Private ReadOnly documents As New List(Of Document) From {New Document("Drawing1.dwg", New Database(True, False))}

        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return documents(0)
            End Get
        End Property

        ''' <summary>Opens a drawing file (its DXF form, see Database.ReadDwgFile) as a document.</summary>
        Public Function Open(fileName As String) As Document
            Dim database As New Database(False, False)
            database.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            Dim res As New Document(IO.Path.GetFullPath(fileName), database)
            documents.Add(res)
            Return res
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return documents.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Document
        Friend Sub New(name As String, database As Database)
            Me.Name = name
            Me.Database = database
            Editor = New EditorInput.Editor(database)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor
        ''' <summary>How many locks are held and not yet disposed.</summary>
        Friend Property Locks As Integer

        Public Function LockDocument() As DocumentLock
            Locks += 1
            Return New DocumentLock(Me)
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Private ReadOnly document As Document

        Friend Sub New(document As Document)
            Me.document = document
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            document.Locks -= 1
        End Sub
    End Class
End Namespace

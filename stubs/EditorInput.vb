' Stand-in for BricsCAD's .NET API (Bricscad.EditorInput), not the host: the command line is the
' console; points are typed on standard input, and a selection takes what a user typing ALL would.
Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Cancel = -5002
        [Error] = -5001
    End Enum

    Public Class Editor
        Private ReadOnly database As Database

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        ''' <summary>Maps UCS points to world ones.</summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>Reads "x,y" or "x,y,z"; an empty line is None, the end of input Cancel.</summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Console.Write(vbLf & options.Message)
            If options.UseBasePoint Then Console.Write(String.Format(CultureInfo.InvariantCulture, " (base {0},{1},{2})", options.BasePoint.X, options.BasePoint.Y, options.BasePoint.Z))
            Console.Write(": ")
            Dim line As String = Console.In.ReadLine()
            If line Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, Nothing)
            If line.Trim() = "" Then Return New PromptPointResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Error), Nothing)
            Dim c As Double() = Nothing
            Try
                c = line.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
            Catch ex As FormatException
            End Try
            If c Is Nothing OrElse c.Length < 2 OrElse c.Length > 3 Then Return New PromptPointResult(PromptStatus.Error, Nothing)
            Return New PromptPointResult(PromptStatus.OK, New Point3d(c(0), c(1), If(c.Length = 3, c(2), 0)))
        End Function

        ''' <summary>Takes every entity of the current space that passes the filter.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Console.WriteLine(vbLf & options.MessageForAdding & " ALL")
            Dim space As BlockTableRecord = CType(database.CurrentSpaceId.Target, BlockTableRecord)
            Dim ids As ObjectId() = space.Live.Where(Function(e) filter.Passes(CType(e, Entity))).Select(Function(e) e.ObjectId).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function
    End Class

    Public Class PromptPointOptions
        Friend ReadOnly Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Property AllowNone As Boolean
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
    End Class

    Public Class PromptPointResult
        Friend Sub New(status As PromptStatus, value As Point3d)
            Me.Status = status
            Me.Value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As Point3d
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = ""
        Public Property RejectObjectsOnLockedLayers As Boolean
    End Class

    Public Class PromptSelectionResult
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return CType(ids.Clone(), ObjectId())
        End Function
    End Class

    ''' <summary>
    ''' -4 groups "&lt;AND"…"AND&gt;" and "&lt;OR"…"OR&gt;" (the list itself is one AND group), code 0
    ''' the entity's type, code 2 a block reference's block name, both matched with the host's wildcards.
    ''' </summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(value As TypedValue())
            values = value
        End Sub

        Friend Function Passes(entity As Entity) As Boolean
            Return Group(entity, 0, "AND")
        End Function

        Private Function Group(entity As Entity, ByRef index As Integer, kind As String) As Boolean
            Dim results As New List(Of Boolean)
            While index < values.Length
                Dim value As TypedValue = values(index)
                index += 1
                If value.TypeCode = DxfCode.Operator Then
                    Dim text As String = CStr(value.Value).ToUpperInvariant()
                    If Not text.StartsWith("<") Then Exit While
                    results.Add(Group(entity, index, text.Substring(1)))
                ElseIf value.TypeCode = DxfCode.Start Then
                    results.Add(Matches(entity.DxfName, CStr(value.Value)))
                ElseIf value.TypeCode = DxfCode.BlockName Then
                    results.Add(TypeOf entity Is BlockReference AndAlso Matches(CType(entity, BlockReference).Name, CStr(value.Value)))
                Else
                    results.Add(False)
                End If
            End While
            Return If(kind = "OR", results.Contains(True), Not results.Contains(False))
        End Function

        ''' <summary>* any run, ? one character, # a digit, @ a letter, "," between alternatives, ` takes the next character as it is.</summary>
        Private Shared Function Matches(text As String, pattern As String) As Boolean
            Dim expression As New Text.StringBuilder("^(?:")
            For i As Integer = 0 To pattern.Length - 1
                Select Case pattern(i)
                    Case "`"c
                        i += 1
                        If i < pattern.Length Then expression.Append(Regex.Escape(pattern(i)))
                    Case "*"c : expression.Append(".*")
                    Case "?"c : expression.Append(".")
                    Case "#"c : expression.Append("[0-9]")
                    Case "@"c : expression.Append("[A-Za-z]")
                    Case ","c : expression.Append(")$|^(?:")
                    Case Else : expression.Append(Regex.Escape(pattern(i)))
                End Select
            Next
            Return Regex.IsMatch(text, expression.Append(")$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function
    End Class
End Namespace

' Stand-in for BricsCAD's .NET API (Teigha.DatabaseServices.Database), not the host: one drawing held
' in memory. These machines can't read DWG, so ReadDwgFile reads a drawing's DXF text form instead.
Namespace Teigha.DatabaseServices

    Public Class Database
        Implements IDisposable
        Private ReadOnly objects As New Dictionary(Of Long, DBObject)
        Private lastHandle As Long
        Friend ReadOnly Blocks As New BlockTable
        Private ReadOnly namedObjects As New DBDictionary

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            Register(Blocks)
            Register(namedObjects)
            Blocks.Add(New BlockTableRecord With {.Name = "*Model_Space"})
            Blocks.Add(New BlockTableRecord With {.Name = "*Paper_Space"})
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property ObjectContextManager As New ObjectContextManager
        Public Property Insunits As UnitsValue
        Public Property AnnotativeDwg As Boolean
        Friend ReadOnly Property IsDisposed As Boolean

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return namedObjects.ObjectId
            End Get
        End Property

        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return Blocks("*Model_Space")
            End Get
        End Property

        Private ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return Blocks.Find("*Model_Space")
            End Get
        End Property

        Private Sub Register(obj As DBObject)
            lastHandle += 1
            obj.SetIdentity(Me, New Handle(lastHandle))
            objects(lastHandle) = obj
            For Each child As DBObject In obj.Children
                Register(child)
            Next
        End Sub

        ''' <summary>Puts obj into owner: a handle, an owner, and a place in the newest open transaction.</summary>
        Friend Function Add(owner As DBObject, obj As DBObject) As ObjectId
            owner.Children.Add(obj)
            obj.Owner = owner
            Register(obj)
            If TransactionManager.Open.Count > 0 Then TransactionManager.Open.Last().Added.Add(obj)
            Return obj.ObjectId
        End Function

        Friend Sub Forget(obj As DBObject)
            objects.Remove(obj.Handle.Value)
            obj.SetIdentity(Nothing, Nothing)
        End Sub

        Friend Function Find(handle As Long) As DBObject
            Dim res As DBObject = Nothing
            objects.TryGetValue(handle, res)
            Return res
        End Function

        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim res As DBObject = Find(objHandle.Value)
            If res Is Nothing Then Throw New Teigha.Runtime.Exception("eUnknownHandle: " & objHandle.Value.ToString("X"))
            Return res.ObjectId
        End Function

        ''' <summary>A copy of an entity of this or another drawing, with the blocks it uses brought here.</summary>
        Private Function CopyIn(entity As DBObject) As Entity
            Dim res As Entity = CType(entity.Copy(), Entity)
            Dim reference As BlockReference = TryCast(res, BlockReference)
            If reference IsNot Nothing AndAlso reference.BlockTableRecord.Target.Database IsNot Me Then
                Dim source As BlockTableRecord = CType(reference.BlockTableRecord.Target, BlockTableRecord)
                Dim record As BlockTableRecord = Blocks.Find(source.Name)
                If record Is Nothing Then
                    record = New BlockTableRecord With {.Name = source.Name, .Units = source.Units}
                    Blocks.Add(record)
                    Fill(record, source)
                End If
                reference.BlockTableRecord = record.ObjectId
            End If
            Return res
        End Function

        Private Sub Fill(record As BlockTableRecord, source As BlockTableRecord)
            For Each entity As DBObject In source.Live
                Add(record, CopyIn(entity))
            Next
        End Sub

        ''' <summary>A new drawing whose model space holds copies of the block's entities, annotative as the block is.</summary>
        Public Function Wblock(blockId As ObjectId) As Database
            Dim res As New Database(True, True)
            res.AnnotativeDwg = CType(blockId.Target, BlockTableRecord).Annotative = AnnotativeStates.True
            res.Fill(res.ModelSpace, CType(blockId.Target, BlockTableRecord))
            Return res
        End Function

        ''' <summary>
        ''' Copies the source's model space into the block blockName, new or emptied and refilled. Throws
        ''' eSelfReference when the copy would hold a reference to blockName itself, through any depth.
        ''' </summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            If Reaches(dataBase.ModelSpace, blockName) Then Throw New Teigha.Runtime.Exception("eSelfReference: " & blockName)
            Dim record As BlockTableRecord = Blocks.Find(blockName)
            If record Is Nothing Then
                record = New BlockTableRecord With {.Name = blockName}
                Blocks.Add(record)
            Else
                record.Live.ToList().ForEach(Sub(e) e.Erase())
            End If
            Fill(record, dataBase.ModelSpace)
            Return record.ObjectId
        End Function

        ''' <summary>Whether a reference in source leads to the block name, using this drawing's blocks where they exist.</summary>
        Private Function Reaches(source As BlockTableRecord, name As String) As Boolean
            For Each reference As BlockReference In source.Live.OfType(Of BlockReference)()
                Dim used As BlockTableRecord = CType(reference.BlockTableRecord.Target, BlockTableRecord)
                If used.Name = name OrElse Reaches(If(Blocks.Find(used.Name), used), name) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Reads a drawing's DXF text: $INSUNITS and $ANNOTATIVEDWG from HEADER, BLOCK to ENDBLK from BLOCKS, and LINE,
        ''' INSERT and ATTDEF in a block or in ENTITIES (model space). Anything else is passed over.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As IO.FileShare, allowCPConversion As Boolean, password As String)
            Try
                Dim lines As String() = IO.File.ReadAllLines(fileName)
                If lines.Length < 2 OrElse lines(0).Trim() <> "0" OrElse lines(1).Trim() <> "SECTION" Then Throw New FormatException("no SECTION at the start")
                Dim section As String = "", kind As String = "", variable As String = ""
                Dim owner As BlockTableRecord = Nothing
                Dim data As New Dictionary(Of Integer, String)
                For i As Integer = 0 To lines.Length - 2 Step 2
                    Dim code As Integer = Integer.Parse(lines(i).Trim(), CultureInfo.InvariantCulture)
                    Dim value As String = lines(i + 1).Trim()
                    If code = 0 Then
                        Select Case kind
                            Case "SECTION" : section = data(2)
                            Case "BLOCK" : owner = NamedBlock(data(2))
                            Case "ENDBLK" : owner = Nothing
                            Case Else
                                Dim entity As Entity = ReadEntity(kind, data)
                                Dim target As BlockTableRecord = If(owner, If(section = "ENTITIES", ModelSpace, Nothing))
                                If entity IsNot Nothing AndAlso target IsNot Nothing Then Add(target, entity)
                        End Select
                        kind = value
                        variable = ""
                        data.Clear()
                    ElseIf code = 9 Then
                        variable = value
                    ElseIf variable = "$INSUNITS" AndAlso code = 70 Then
                        Insunits = CType(Integer.Parse(value, CultureInfo.InvariantCulture), UnitsValue)
                    ElseIf variable = "$ANNOTATIVEDWG" AndAlso code = 70 Then
                        AnnotativeDwg = value = "1"
                    Else
                        data(code) = value
                    End If
                Next
                If kind <> "EOF" Then Throw New FormatException("no EOF at the end")
            Catch ex As System.Exception When Not TypeOf ex Is Teigha.Runtime.Exception
                Throw New Teigha.Runtime.Exception("eDwgNotReadable: " & fileName & ": " & ex.Message)
            End Try
        End Sub

        Private Function NamedBlock(name As String) As BlockTableRecord
            Dim res As BlockTableRecord = Blocks.Find(name)
            If res Is Nothing Then
                res = New BlockTableRecord With {.Name = name}
                Blocks.Add(res)
            End If
            Return res
        End Function

        Private Function ReadEntity(kind As String, data As Dictionary(Of Integer, String)) As Entity
            Dim number = Function(code As Integer, fallback As Double) If(data.ContainsKey(code), Double.Parse(data(code), CultureInfo.InvariantCulture), fallback)
            Dim point = Function(code As Integer) New Point3d(number(code, 0), number(code + 10, 0), number(code + 20, 0))
            Select Case kind
                Case "LINE"
                    Return New Line(point(10), point(11))
                Case "INSERT"
                    Return New BlockReference(point(10), NamedBlock(data(2)).ObjectId) With {
                        .Rotation = number(50, 0) * Math.PI / 180,
                        .ScaleFactors = New Scale3d(number(41, 1), number(42, 1), number(43, 1))}
                Case "ATTDEF"
                    Return New AttributeDefinition With {.Position = point(10), .Tag = data(2),
                        .TextString = If(data.ContainsKey(1), data(1), ""),
                        .Constant = (CInt(number(70, 0)) And 2) <> 0, .LockPositionInBlock = number(280, 0) = 1}
            End Select
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub
    End Class
End Namespace

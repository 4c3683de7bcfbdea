' Stand-in for BricsCAD's .NET API (Teigha.DatabaseServices), not the host: the members that BrimeBex
' calls, doing their work on drawings held in memory. Objects stay live: opening one hands it back.
Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        [Operator] = -4
        Start = 0
        Text = 1
        BlockName = 2
        ExtendedDataRegAppName = 1001
        ExtendedDataHandle = 1005
    End Enum

    Public Enum AnnotativeStates
        NotApplicable = 0
        [True] = 1
        [False] = 2
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub

        Public Shared ReadOnly Property Null As ObjectId

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.IsErased
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target Is b.Target
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Target IsNot b.Target
        End Operator
    End Structure

    Public Structure Handle
        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Long
    End Structure

    Public Structure TypedValue
        Public Sub New(typeCode As Integer, Optional value As Object = Nothing)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
    End Structure

    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue)
        Private ReadOnly values As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            Me.values.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            values.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return values.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DBObject
        ' What the object holds: a table's records, a record's entities, a dictionary's entries,
        ' a reference's attributes.
        Friend Children As New List(Of DBObject)
        Friend Owner As DBObject
        Friend Key As String
        Friend ReadOnly Contexts As New List(Of ObjectContext)
        Private _database As Database
        Private _handle As Handle

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(_database Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(Owner Is Nothing, ObjectId.Null, Owner.ObjectId)
            End Get
        End Property

        Public Property XData As ResultBuffer
        Public ReadOnly Property IsErased As Boolean
        Public Property Annotative As AnnotativeStates

        Public Sub UpgradeOpen()
        End Sub

        Public Sub [Erase]()
            _IsErased = True
        End Sub

        Public Sub AddContext(context As ObjectContext)
            Contexts.Add(context)
        End Sub

        Friend Sub SetIdentity(database As Database, handle As Handle)
            _database = database
            _handle = handle
        End Sub

        Friend ReadOnly Property Live As IEnumerable(Of DBObject)
            Get
                Return Children.Where(Function(c) Not c.IsErased).ToList()
            End Get
        End Property

        ''' <summary>A copy outside any database, with copies of what it holds.</summary>
        Friend Function Copy() As DBObject
            Dim res As DBObject = CType(MemberwiseClone(), DBObject)
            res.SetIdentity(Nothing, Nothing)
            res.Owner = Nothing
            res.Children = New List(Of DBObject)
            For Each child As DBObject In Live
                Dim c As DBObject = child.Copy()
                c.Owner = res
                res.Children.Add(c)
            Next
            Return res
        End Function
    End Class

    Public Class Entity
        Inherits DBObject

        Public Property Visible As Boolean = True

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property

        Public Overridable Sub TransformBy(transform As Matrix3d)
        End Sub

        ''' <summary>The type name that a selection filter's code 0 matches.</summary>
        Friend Overridable ReadOnly Property DxfName As String
            Get
                Return Me.GetType().Name.ToUpperInvariant()
            End Get
        End Property
    End Class

    Public Class Line
        Inherits Entity
        Friend StartPoint, EndPoint As Point3d

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1
            EndPoint = pointer2
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform)
            EndPoint = EndPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Friend Vertices As New List(Of Point2d)

        Public Sub New(vertices As Integer)
        End Sub

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Vertices.Insert(index, pt)
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Vertices = Vertices.Select(Function(v) New Point3d(v.X, v.Y, 0).TransformBy(transform)).Select(Function(p) New Point2d(p.X, p.Y)).ToList()
        End Sub
    End Class

    Public Class Hatch
        Inherits Entity
    End Class

    Public Class MText
        Inherits Entity

        Public Property Location As Point3d

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Location = Location.TransformBy(transform)
        End Sub
    End Class

    ''' <summary>What attribute definitions and references share.</summary>
    Public Class DBText
        Inherits Entity

        Public Property Position As Point3d
        Public Property TextString As String = ""
        Public Property Tag As String = ""
        Public Property LockPositionInBlock As Boolean

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Public Property Constant As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText
        Private Shared ReadOnly FieldCode As New Regex("%<.*?>%")

        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            Tag = attDef.Tag
            TextString = attDef.TextString
            Position = attDef.Position.TransformBy(blockTransform)
            LockPositionInBlock = attDef.LockPositionInBlock
        End Sub

        Public Property MTextAttribute As MText

        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return MTextAttribute IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasFields As Boolean
            Get
                Return FieldCode.IsMatch(TextString)
            End Get
        End Property

        ''' <summary>A field that can't be evaluated here shows as the host shows one: ####.</summary>
        Public Sub ConvertFieldToText()
            TextString = FieldCode.Replace(TextString, "####")
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly reference As BlockReference

        Friend Sub New(reference As BlockReference)
            Me.reference = reference
        End Sub

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            Return reference.Database.Add(reference, attribute)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return reference.Children.Select(Function(c) c.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Private dynamicProperties As DynamicBlockReferencePropertyCollection

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property BlockTableRecord As ObjectId

        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return CType(BlockTableRecord.Target, BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Scale, then rotation about Z, then the move to Position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim c As Double = Math.Cos(Rotation), s As Double = Math.Sin(Rotation), f As Scale3d = ScaleFactors
                Return New Matrix3d({f.X * c, -f.Y * s, 0, Position.X, f.X * s, f.Y * c, 0, Position.Y, 0, 0, f.Z, Position.Z, 0, 0, 0, 1})
            End Get
        End Property

        ''' <summary>Moves the reference and the attributes locked in block position.</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Position = Position.TransformBy(transform)
            Rotation += Math.Atan2(transform.Item(1, 0), transform.Item(0, 0))
            Dim axis = Function(c As Integer) Math.Sqrt(transform.Item(0, c) ^ 2 + transform.Item(1, c) ^ 2 + transform.Item(2, c) ^ 2)
            ScaleFactors = New Scale3d(ScaleFactors.X * axis(0), ScaleFactors.Y * axis(1), ScaleFactors.Z * axis(2))
            For Each attribute As AttributeReference In Live
                If attribute.LockPositionInBlock Then attribute.TransformBy(transform)
            Next
        End Sub

        Public Sub Explode(entitySet As DBObjectCollection)
            For Each piece As Entity In Definition.Live
                Dim c As Entity = CType(piece.Copy(), Entity)
                c.TransformBy(BlockTransform)
                entitySet.Add(c)
            Next
        End Sub

        Public Sub ExplodeToOwnerSpace()
            If ScaleFactors.X <> ScaleFactors.Y OrElse ScaleFactors.Y <> ScaleFactors.Z Then Throw New Teigha.Runtime.Exception("eCannotScaleNonUniformly")
            Dim pieces As New DBObjectCollection
            Explode(pieces)
            For Each piece As Entity In pieces
                Database.Add(Owner, piece)
            Next
        End Sub

        ''' <summary>Nothing is drawn here, so there is nothing to redraw.</summary>
        Public Sub RecordGraphicsModified(setModified As Boolean)
        End Sub

        ''' <summary>The block that an AcDbBlockRepBTag handle on this reference's block links to, else that block.</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Dim linked As Boolean
                For Each value As TypedValue In If(Definition.XData, New ResultBuffer())
                    If value.TypeCode = DxfCode.ExtendedDataRegAppName Then linked = CStr(value.Value) = "AcDbBlockRepBTag"
                    If linked AndAlso value.TypeCode = DxfCode.ExtendedDataHandle Then
                        Dim h As Long = If(TypeOf value.Value Is Handle, CType(value.Value, Handle).Value, Convert.ToInt64(CStr(value.Value), 16))
                        Dim found As DBObject = Database.Find(h)
                        If TypeOf found Is BlockTableRecord Then Return found.ObjectId
                    End If
                Next
                Return BlockTableRecord
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return CType(DynamicBlockTableRecord.Target, BlockTableRecord).IsDynamicBlock
            End Get
        End Property

        ''' <summary>This reference's own copies of its dynamic block's properties.</summary>
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                If dynamicProperties Is Nothing Then
                    dynamicProperties = New DynamicBlockReferencePropertyCollection
                    For Each p As DynamicBlockReferenceProperty In CType(DynamicBlockTableRecord.Target, BlockTableRecord).DynamicProperties
                        dynamicProperties.Add(New DynamicBlockReferenceProperty(p.PropertyName, p.PropertyTypeCode, p.Value))
                    Next
                End If
                Return dynamicProperties
            End Get
        End Property

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
    End Class

    Public Class DynamicBlockReferenceProperty
        Private _value As Object

        Friend Sub New(name As String, typeCode As Short, value As Object)
            PropertyName = name
            PropertyTypeCode = typeCode
            Me.Value = value
        End Sub

        Public ReadOnly Property PropertyName As String
        Public ReadOnly Property PropertyTypeCode As Short

        ''' <summary>Takes only a value of the type that the type code names.</summary>
        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                Dim wanted As Type = Nothing
                Select Case PropertyTypeCode
                    Case 1 : wanted = GetType(Double)
                    Case 2 : wanted = GetType(Integer)
                    Case 3 : wanted = GetType(Short)
                    Case 5 : wanted = GetType(String)
                End Select
                If wanted IsNot Nothing AndAlso (value Is Nothing OrElse value.GetType() IsNot wanted) Then
                    Throw New Teigha.Runtime.Exception("eInvalidInput: " & PropertyName & " takes a " & wanted.Name)
                End If
                _value = value
            End Set
        End Property
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Inherits List(Of DynamicBlockReferenceProperty)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBDictionary
        Inherits DBObject

        Public Function GetAt(entryName As String) As ObjectId
            Dim entry As DBObject = Live.FirstOrDefault(Function(c) String.Equals(c.Key, entryName, StringComparison.OrdinalIgnoreCase))
            If entry Is Nothing Then Throw New Teigha.Runtime.Exception("eKeyNotFound: " & entryName)
            Return entry.ObjectId
        End Function

        Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
            Children.RemoveAll(Function(c) String.Equals(c.Key, searchKey, StringComparison.OrdinalIgnoreCase))
            newValue.Key = searchKey
            Return Database.Add(Me, newValue)
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject

        Public Property Data As ResultBuffer
    End Class

    Public Class BlockTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend Function Find(name As String) As BlockTableRecord
            Return Live.Cast(Of BlockTableRecord).FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Has(key As String) As Boolean
            Return Find(key) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim record As BlockTableRecord = Find(key)
                If record Is Nothing Then Throw New Teigha.Runtime.Exception("eKeyNotFound: " & key)
                Return record.ObjectId
            End Get
        End Property

        Public Function Add(value As BlockTableRecord) As ObjectId
            Return Database.Add(Me, value)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.Select(Function(c) c.ObjectId).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly DynamicProperties As New List(Of DynamicBlockReferenceProperty)
        Private dynamic As Boolean

        Public Property Name As String = ""
        Public Property Units As UnitsValue

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not {"*MODEL_SPACE", "*PAPER_SPACE"}.Contains(Name.ToUpperInvariant())
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return dynamic
            End Get
        End Property

        ''' <summary>Stand-in only: declares this block dynamic, with one more dynamic property.</summary>
        Public Sub DeclareDynamic(propertyName As String, propertyTypeCode As Short, value As Object)
            dynamic = True
            DynamicProperties.Add(New DynamicBlockReferenceProperty(propertyName, propertyTypeCode, value))
        End Sub

        Public Function AppendEntity(entity As Entity) As ObjectId
            Return Database.Add(Me, entity)
        End Function

        ''' <summary>Every live reference to this block, in any block of the drawing.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim res As New ObjectIdCollection
            For Each record As DBObject In Database.Blocks.Live
                For Each reference As BlockReference In record.Live.OfType(Of BlockReference)()
                    If reference.BlockTableRecord.Target Is Me Then res.Add(reference.ObjectId)
                Next
            Next
            Return res
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.Select(Function(c) c.ObjectId).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ObjectContext
    End Class

    Public Class ObjectContextCollection
        Public ReadOnly Property CurrentContext As New ObjectContext
    End Class

    Public Class ObjectContextManager
        Private ReadOnly collections As New Dictionary(Of String, ObjectContextCollection) From {{"ACDB_ANNOTATIONSCALES", New ObjectContextCollection}}

        Public Function GetContextCollection(collectionName As String) As ObjectContextCollection
            Return collections(collectionName)
        End Function
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)

        Friend Sub New(database As Database)
            Me.Database = database
        End Sub

        Friend ReadOnly Property Database As Database

        Public Function StartTransaction() As Transaction
            If Database.IsDisposed Then Throw New Teigha.Runtime.Exception("eWasErased: the drawing is disposed")
            Dim res As New Transaction(Me)
            Open.Add(res)
            Return res
        End Function
    End Class

    ''' <summary>Disposed without Commit, it takes back the objects added while it was the newest one open.</summary>
    Public Class Transaction
        Implements IDisposable
        Friend ReadOnly Added As New List(Of DBObject)
        Private ReadOnly manager As TransactionManager
        Private ended As Boolean

        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Teigha.Runtime.Exception("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New Teigha.Runtime.Exception("eWasErased")
            Return id.Target
        End Function

        ''' <summary>Objects are taken into the transaction when they are added to an owner.</summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
            Dim index As Integer = manager.Open.IndexOf(Me)
            If index > 0 Then manager.Open(index - 1).Added.AddRange(Added)
            Added.Clear()
            [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each obj As DBObject In Added
                obj.Owner.Children.Remove(obj)
                manager.Database.Forget(obj)
            Next
            Added.Clear()
            [End]()
        End Sub

        Private Sub [End]()
            manager.Open.Remove(Me)
        End Sub
    End Class

    Public NotInheritable Class HostApplicationServices
        Private Shared working As Database

        Public Shared Property WorkingDatabase As Database
            Get
                If working Is Nothing Then working = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
                Return working
            End Get
            Set(value As Database)
                working = value
            End Set
        End Property
    End Class

    Public NotInheritable Class SymbolUtilityServices
        ''' <summary>Throws for an empty name or one with a character that symbol names can't hold.</summary>
        Public Shared Sub ValidateSymbolName(name As String, allowVerticalBar As Boolean)
            Dim refused As String = "<>/\"":;?*,=`" & If(allowVerticalBar, "", "|")
            If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(refused.ToCharArray()) >= 0 Then
                Throw New Teigha.Runtime.Exception("eInvalidSymbolTableName: " & name)
            End If
        End Sub
    End Class
End Namespace

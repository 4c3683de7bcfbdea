' Wraps one Teigha BlockReference together with its owning AcadDrawing and the transaction that
' drawing held at construction. It offers operations on the reference: exploding it into the
' current space, transforming it with its attributes, resolving its block name, reading or setting
' dynamic properties, and finding or rewriting attribute references by tag. All object access goes
' through a transaction, so a wrapper is meant to be used while that transaction is still open.
' Write paths call UpgradeOpen first and ignore its failure, so an object that cannot be upgraded
' still proceeds to the write.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class AcadBlockReference
    Private mTrans As Transaction
    Private mDrawing As AcadDrawing
    Private mBlockReference As BlockReference
    Sub New(ByVal initBref As BlockReference, ByVal iniDwg As AcadDrawing)
        ' When the activation flag is off, construction raises error 2411 and no fields are
        ' assigned.
        If Not Commons2._isActivated Then
            Err.Raise(2411, , LocalizedStrings.LicenseErrorMessage())
            Exit Sub
        End If
        mDrawing = iniDwg
        ' The Transaction property returns this captured object, while Explode and TransformBy
        ' read mDrawing.Transaction afresh at call time.
        mTrans = mDrawing.Transaction
        mBlockReference = initBref
    End Sub

    Public ReadOnly Property Drawing As AcadDrawing
        Get
            Return mDrawing
        End Get
    End Property

    Public Property BlockReference As BlockReference
        Get
            Return mBlockReference
        End Get
        Set(value As BlockReference)
            mBlockReference = value
        End Set
    End Property

    Public ReadOnly Property Database As Database
        Get
            Database = mBlockReference.Database
        End Get
    End Property

    Public ReadOnly Property Transaction As Transaction
        Get
            Transaction = mTrans
        End Get
    End Property

    ''' <summary>
    ''' Explodes block reference
    ''' </summary>
    ''' <param name="NoErase">If set to true the original block reference is not erased</param>
    Public Function [Explode](Optional NoErase As Boolean = False) As DBObjectCollection
        Dim explodedObjects As New DBObjectCollection

        ' The exploded pieces are new objects not yet in the database; the loop below appends each
        ' to the current space and registers it with the transaction.
        mBlockReference.Explode(explodedObjects)

        ' Erasing requires write access, which is why UpgradeOpen comes first; with NoErase the
        ' original stays in place alongside its exploded copies.
        If NoErase = False Then
            mBlockReference.UpgradeOpen()
            mBlockReference.Erase()
        End If

        For Each explodedObject As DBObject In explodedObjects
            mDrawing.CurSpace(OpenMode.ForRead).AppendEntity(explodedObject)
            mDrawing.Transaction.AddNewlyCreatedDBObject(explodedObject, True)
        Next
        Return explodedObjects
    End Function

    Public Sub TransformBy(matrix As Matrix3d)
        Try
            mBlockReference.UpgradeOpen()
        Catch ex As Exception
        End Try
        ' Afterwards, each attribute reference is opened for write and transformed by the same
        ' matrix unless it is locked to its position in the block. A failure on one attribute is
        ' ignored so the remaining attributes are still processed.
        mBlockReference.TransformBy(matrix)

        If (mBlockReference.AttributeCollection IsNot Nothing) Then
            For Each zId As ObjectId In mBlockReference.AttributeCollection
                Try
                    Dim attref As AttributeReference = mDrawing.Transaction.GetObject(zId, OpenMode.ForWrite)
                    If attref.LockPositionInBlock = False Then
                        attref.TransformBy(matrix)
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Public Function EffectiveName() As String
        Dim blockName As String
        Try
            ' For a dynamic block, the name is read from its DynamicBlockTableRecord; a
            ' non-dynamic block, or any exception here, falls back to the reference's own Name.
            If mBlockReference.IsDynamicBlock Then
                blockName = TryCast(mTrans.GetObject(mBlockReference.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            Else
                blockName = mBlockReference.Name
            End If
        Catch ex As Exception
            blockName = mBlockReference.Name
        End Try
        Return blockName
    End Function

    Public Function GetDynProp(PropName As String, Optional NewValue As Object = Nothing) As Object
        ' Names are compared uppercased on both sides, so matching ignores case. The result is
        ' Nothing when the collection cannot be read or no property matches.
        PropName = PropName.ToUpper
        Dim dynProps As DynamicBlockReferencePropertyCollection
        Try
            dynProps = mBlockReference.DynamicBlockReferencePropertyCollection
        Catch ex As Exception
            Return Nothing
        End Try

        Dim bProperty As DynamicBlockReferenceProperty
        For Each bProperty In dynProps
            If bProperty.PropertyName.ToUpper = PropName Then
                If NewValue IsNot Nothing Then
                    Try
                        mBlockReference.UpgradeOpen()
                    Catch ex As Exception
                    End Try
                    ' For type codes 1, 2 or 3, the value is tried as a Double, then as a Short,
                    ' then assigned unchanged. For example, "12.5" becomes 12.5 and Exit Select
                    ' skips the fallbacks.
                    Select Case bProperty.PropertyTypeCode
                        Case 1, 2, 3
                            Try
                                bProperty.Value = CDbl(NewValue)
                                Exit Select
                            Catch ex As Exception
                                Try
                                    bProperty.Value = CShort(NewValue)
                                Catch ex2 As Exception
                                    bProperty.Value = NewValue
                                End Try
                            End Try
                        Case Else
                            bProperty.Value = NewValue
                    End Select
                End If
                ' The value is read back after any assignment, so the caller sees what the
                ' property actually holds.
                Return bProperty.Value
            End If
        Next

        Return Nothing
    End Function

    Public Function GetAttString(Tag As String) As String
        Dim aList As List(Of ObjectId) = GetAtts(Tag)
        ' Returns Nothing when no tag matches, and the first match's text when several do.
        If aList.Count = 0 Then
            Return Nothing
        End If
        GetAttString = CType(Me.Transaction.GetObject(aList(0), OpenMode.ForRead), AttributeReference).TextString
    End Function

    Public Function GetAtts(ByVal Tag As String, Optional NewValue As String = Nothing) As List(Of ObjectId)
        Dim id As ObjectId
        Dim aRef As AttributeReference = Nothing

        GetAtts = New List(Of ObjectId)

        ' Erased attributes are skipped. Opening for write is tried first so that NewValue can be
        ' applied, falling back to read access.
        For Each id In mBlockReference.AttributeCollection
            If Not id.IsErased Then
                Try
                    aRef = mTrans.GetObject(id, OpenMode.ForWrite)
                Catch ex As System.Exception
                    aRef = mTrans.GetObject(id, OpenMode.ForRead)
                End Try
                Dim cond As Boolean = False
                ' When the tag contains any of the three pattern characters, an attribute matches
                ' by equality or by Like, both uppercased; otherwise only exact, case-insensitive
                ' equality counts.
                If Tag.Contains(LocalizedStrings.PatternChar1()) OrElse Tag.Contains(LocalizedStrings.PatternChar2()) OrElse Tag.Contains(LocalizedStrings.PatternChar3()) Then
                    cond = aRef.Tag.ToUpper = Tag.ToUpper OrElse aRef.Tag.ToUpper Like Tag.ToUpper
                Else
                    cond = aRef.Tag.ToUpper = Tag.ToUpper
                End If
                If cond Then
                    GetAtts.Add(id)
                    ' A Nothing NewValue makes this a lookup only, while an empty string still
                    ' overwrites every matching attribute.
                    If Not IsNothing(NewValue) Then
                        If aRef.HasFields Then
                            aRef.ConvertFieldToText()
                        End If
                        aRef.TextString = NewValue
                    End If
                End If
            End If
        Next
    End Function
End Class

Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
''' <summary>
''' encapsulates most text and group manipulation commands and properties (e.g. this.acadcurrentDB.SymbolTableName.Add();) straight from the TeighaDatabase. SymbolTable can be a BlockTable that contains BlockTableRecords or a LayoutTable or GroupTable or TextstyleTable etc ...
'''(see Teigha's Symbol class hierarchy])
''' </summary>
Public Class AcadBlock

    Dim _acadBlock As BlockTableRecord
    Dim _acadTransaction As Transaction
    Dim _AcadDrawing As AcadDrawing

    ''' <summary>
    ''' Raises error 2411 when the host library is not activated, so no instance exists without it.
    ''' The drawing's transaction is captured here, and every later GetObject goes through it.
    ''' </summary>
    Public Sub New(iniBlock As BlockTableRecord, iniDwg As AcadDrawing)
        If Not Commons2._isActivated Then
            Err.Raise(2411, , LocalizedStrings.AutoCADdllNotLoaded)
            Exit Sub
        End If
        _acadBlock = iniBlock
        _AcadDrawing = iniDwg
        _acadTransaction = _AcadDrawing.Transaction
    End Sub
#Region "*Properties"

    ''' <summary>
    ''' The block object if you want to modify it
    ''' </summary>
    Public Property Block As BlockTableRecord
        Get
            Return Me._acadBlock
        End Get
        Set(value As BlockTableRecord)
            Me._acadBlock = value
        End Set
    End Property

    ''' <summary>
    ''' if the block is a dynamic block representation BlockTableRecord (anonynous), tries to find/return the real parent block name, if not exists, returns current (anonymous) name
    ''' </summary>
    ''' <returns>the block name if not dynamic or the parent name, or the current name if not found parent</returns>
    Public Function EffectiveName() As String
        ' Named blocks return their own name at the end. Anonymous records are resolved through
        ' XData, and fall back to their own name if there is no XData, no matching handle, or the
        ' handle cannot be opened.
        If Me.Block.IsAnonymous Then ' for a dynamic block representation BlockTableRecord (anonynous), try to find the real parent block 
            Dim myXData As ResultBuffer = Me.Block.XData
            If myXData Is Nothing Then
                Return Me.Block.Name
            Else
                Dim bCheck As Boolean
                For Each rb As TypedValue In myXData
                    ' bCheck is reset by every application-name entry, so a handle only counts if
                    ' the nearest preceding application name is one of the two names checked here.
                    Select Case rb.TypeCode
                        Case DxfCode.ExtendedDataRegAppName
                            If rb.Value = LocalizedStrings.BlockRepBlockTagApp OrElse rb.Value = LocalizedStrings.BlockRepEntityTagApp Then
                                bCheck = True
                            Else
                                bCheck = False
                            End If
                        Case DxfCode.ExtendedDataHandle
                            If bCheck Then
                                Dim realBlockHandle As Handle
                                ' The handle may be stored as a Handle or as text. Text is
                                ' prefixed with HandlePrefix before it is parsed.
                                If rb.Value.GetType Is GetType(Handle) Then
                                    realBlockHandle = CType(rb.Value, Handle)
                                Else
                                    realBlockHandle = New Handle(LocalizedStrings.HandlePrefix & rb.Value)
                                End If
                                Try
                                    Dim realBlockId As ObjectId = Commons2.Handent(realBlockHandle, Me._AcadDrawing)
                                    Return CType(Me._acadTransaction.GetObject(realBlockId, OpenMode.ForRead), BlockTableRecord).Name
                                Catch ex As Exception 'not most likely a dynamic block
                                    Exit For
                                End Try
                            End If
                    End Select
                Next
            End If
        End If
        Return Me.Block.Name
    End Function

    ''' <summary>
    ''' used only with dynamic blocks (see AcadBlock and Inserting a dynamic block) returns all unnamed block records linked to the named and copied block.
    '''In the parent database, the blocks affected by these references 
    ''' have the same geometry but different visibility, plane view direction,
    ''' etc. specific states.you can and most go thru dynamicblocktablerecord except if fonts tables or False name is given
    ''' </summary>
    ''' <returns></returns>
    Public Function AllLinkedUnnamedBlocks(Optional res As List(Of String) = Nothing) As List(Of String)
        ' For a non-dynamic block the caller's list comes back unchanged, which is Nothing when
        ' none was passed.
        If Me.Block.IsDynamicBlock = False Then Return res
        ' A passed-in list is appended to, not cleared, so calling twice with the same list
        ' repeats names.
        If res Is Nothing Then res = New List(Of String)
        For Each acid As ObjectId In Me._AcadDrawing.Blocks(OpenMode.ForRead)
            ' skip if the block record is not an anonymous block (not *U)
            If acid <> Me.Block.ObjectId Then
                Dim blockEntry As BlockTableRecord = CType(_acadTransaction.GetObject(acid, OpenMode.ForRead), BlockTableRecord)
                If blockEntry.IsAnonymous Then
                    Dim BlockName As String = blockEntry.Name
                    ' skip if the block entry name is empty (*U)
                    If BlockName.Length <> 1 AndAlso BlockName.Substring(0, 2) = LocalizedStrings.AnonymousPrefix AndAlso New AcadBlock(blockEntry, Me._AcadDrawing).EffectiveName() = Me.Block.Name Then
                        ' allocate the dynamic block entry if this is an anonymous dynamic block
                        res.Add(BlockName)
                    End If
                End If
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Gets that Block Creation Session Document
    ''' </summary>
    Public ReadOnly Property Drawing As AcadDrawing
        Get
            Return Me._AcadDrawing
        End Get
    End Property

    Public ReadOnly Property Database As Database
        Get
            Return Me._acadBlock.Database
        End Get
    End Property

    Public ReadOnly Property Transaction As Transaction
        Get
            Return Me._acadTransaction
        End Get
    End Property

#End Region
#Region "Insert blocks"
    ''' <summary>
    ''' insert a block into the drawing block table
    ''' </summary> 
    ''' <param name="insP"></param> 
    ''' <param name="BlockName"></param> 
    ''' <param name="xScale"></param> 
    ''' <param name="yScale"></param> 
    ''' <param name="zScale"></param> 
    ''' <param name="rotation"></param> 
    ''' <returns></returns>
    Public Function InsertBlock(insP() As Double, BlockName As String, xScale As Double, yScale As Double, zScale As Double,
                              rotation As Double, Optional ByVal RenameIfDwgHasBlockOfSimilarName As Boolean = False) As ObjectId

        ' The working database is switched to this drawing for the import and insertion. It is
        ' restored on both the success and the exception paths.
        Dim workingDb As Database = HostApplicationServices.WorkingDatabase
        HostApplicationServices.WorkingDatabase = Me._AcadDrawing.Database
        Try
            Dim blockReference As BlockReference
            ' Open the Block table for read
            Dim acBlkTbl As BlockTable = Me._AcadDrawing.Blocks(OpenMode.ForWrite)
            Dim acblkID As ObjectId
            ' An unknown name is treated as a file path. A path ending in Door.dwg is looked up as
            ' Door and imported only if Door is also missing.
            If Not acBlkTbl.Has(BlockName) Then
                Dim fp As String = BlockName
                BlockName = Path.GetFileNameWithoutExtension(fp)
                If acBlkTbl.Has(BlockName) Then
                    acblkID = acBlkTbl.Item(BlockName)
                Else
                    acblkID = Commons2.ImportBlock(fp, Me.Database, True, False, RenameIfDwgHasBlockOfSimilarName)
                End If
            Else
                acblkID = acBlkTbl.Item(BlockName)
            End If

            ' This record must be open for write before AppendEntity.
            Me._acadBlock.UpgradeOpen()
            Dim acBlkTblRcd As BlockTableRecord = CType(Me._acadTransaction.GetObject(acblkID, OpenMode.ForRead), BlockTableRecord) ' Now insert it into the current BlockTableRecord
            blockReference = New BlockReference(New Point3d(insP(0), insP(1), insP(2)), acblkID) ' Create a BlockReference for the block to be insert
            blockReference.Rotation = rotation
            blockReference.ScaleFactors = New Scale3d(xScale, yScale, zScale)
            Dim contextCollection As ObjectContextCollection = Me.Database.ObjectContextManager.GetContextCollection(LocalizedStrings.ANNOTATIONSCALES)

            Me._acadBlock.AppendEntity(blockReference) ' Add the blockReference to the current block
            Me._acadTransaction.AddNewlyCreatedDBObject(blockReference, True) ' and to the document database

            blockReference.UpgradeOpen()
            Try
                ' A non-annotative block's reference still gets the current annotation scale. Any
                ' failure here is ignored so that insertion goes on.
                If acBlkTblRcd.Annotative = AnnotativeStates.False Then blockReference.AddContext(contextCollection.CurrentContext)
            Catch ex As Exception
            End Try

            Dim Marked As Boolean
            For Each acID As ObjectId In acBlkTblRcd
                Dim attrDef = TryCast(Me._acadTransaction.GetObject(acID, OpenMode.ForRead), AttributeDefinition)
                ' Constant attributes stay in the definition and get no reference.
                If attrDef IsNot Nothing AndAlso Not attrDef.Constant Then
                    ' ... then we add instances of the AttributeReference class for these AttributeDefinition objects, sets their text values from the AttributeDefinition and adds the new AttributeReference objects
                    Dim attrRef As New AttributeReference

                    ' A non-annotative definition is made annotative only while its reference is
                    ' built, and is set back to non-annotative once the reference is added. Marked
                    ' records this per attribute.
                    If attrDef.Annotative = AnnotativeStates.False Then
                        attrDef.UpgradeOpen()
                        attrDef.Annotative = AnnotativeStates.True
                        Marked = True
                    Else
                        Marked = False
                    End If

                    ' A failing attribute is reported and skipped, and the other attributes and
                    ' the block reference are still inserted.
                    Try
                        attrRef.SetAttributeFromBlock(attrDef, blockReference.BlockTransform)
                        blockReference.AttributeCollection.AppendAttribute(attrRef)
                        Me._acadTransaction.AddNewlyCreatedDBObject(attrRef, True)
                        attrRef.UpgradeOpen()
                        If Marked Then
                            attrRef.Annotative = AnnotativeStates.False
                            attrRef.AddContext(contextCollection.CurrentContext)
                            attrDef.Annotative = AnnotativeStates.False
                        End If
                        ' The multiline text is moved to the attribute's final position and
                        ' assigned back, because changes to the returned MText only take effect
                        ' through that assignment.
                        If (Marked Or acBlkTblRcd.Annotative = AnnotativeStates.False) AndAlso attrRef.IsMTextAttribute Then
                            Dim amtext As MText = attrRef.MTextAttribute
                            amtext.Location = attrRef.Position
                            If Marked Then
                                amtext.Annotative = AnnotativeStates.False
                                amtext.AddContext(contextCollection.CurrentContext)
                            End If
                            attrRef.MTextAttribute = amtext
                        End If
                    Catch ex As Exception
                        Commons1.ThisEditor.WriteMessage(LocalizedStrings.ProblemWithAttributeValuesAndSkippedWithError & ex.Message)
                    End Try
                End If
            Next

            HostApplicationServices.WorkingDatabase = workingDb
            ' Only the id is returned. The reference stays open in this drawing's transaction.
            Return blockReference.ObjectId
        Catch e As Exception
            HostApplicationServices.WorkingDatabase = workingDb
            Throw e
        End Try

    End Function

    ''' <summary>
    ''' insert a block into the drawing block table
    ''' </summary> 
    ''' <param name="Bname"></param> 
    ''' <param name="Position"></param> 
    ''' <param name="Scale"></param> 
    ''' <param name="Rotation"></param> 
    ''' <returns></returns>
    Public Function InsertBlock(Bname As String, ParentDwgData As Database, Position As Point3d, Optional Scale As Double = 1, Optional Rotation As Double = 0) As ObjectId
        ' A missing block is copied from ParentDwgData first, so the shared insert finds it by
        ' name instead of treating it as a path.
        If Me.Drawing.Blocks(OpenMode.ForRead).Has(Bname) = False Then
            Commons2.ImportBlock(Bname, ParentDwgData, Me.Database, True, False)
        End If
        ' One Scale value is used for x, y and z.
        Return Me.InsertBlock(Position.ToArray, Bname, Scale, Scale, Scale, Rotation)
    End Function

    ''' <summary>
    ''' insert a block into the drawing block table
    ''' </summary> 
    ''' <param name="Bname">bname</param> 
    ''' <param name="Position">pos</param> 
    ''' <param name="Scale">scale</param> 
    ''' <param name="Rotation">rotation</param> 
    ''' <param name="OpenMode">openmode</param> 
    ''' <returns></returns>
    Public Function InsertBlock(Bname As String, Position As Point3d, Optional Scale As Double = 1, Optional Rotation As Double = 0, Optional OpenMode As OpenMode = OpenMode.ForRead, Optional ByVal RenameIfDwgHasBlockOfSimilarName As Boolean = False) As BlockReference
        Dim resid = Me.InsertBlock(Position.ToArray, Bname, Scale, Scale, Scale, Rotation, RenameIfDwgHasBlockOfSimilarName)
        ' The reference is reopened in the caller's mode through the same transaction.
        Return CType(Me._acadTransaction.GetObject(resid, OpenMode), BlockReference)
    End Function
#End Region
#Region "Blockreferences and Blockrecords (dynamic (consider annonymous) blocks)"
    ''' <summary>
    '''  Gets the object IDs of the block references associated to this blockRecord. Optionally restricts references to those owned by the specified block
    ''' </summary> 
    ''' <param name="OwnerID"></param>
    ''' <returns></returns> 
    Public Function AllBlockReferences(Optional ByVal OwnerID As ObjectId = Nothing) As ObjectIdCollection
        ' Erased references are opened anyway, even on locked layers. With the default OwnerID
        ' every reference is returned, otherwise only those whose owner record is OwnerID.
        Dim res = Me.Block.GetBlockReferenceIds(False, True) 'the direct only one level down in the block hierarchy non-redundant references to this block
        Select Case OwnerID
            Case Is = Nothing
                Return res
            Case Else
                Dim OIdc As New ObjectIdCollection
                For Each itm As ObjectId In res
                    If CType(Me._acadTransaction.GetObject(itm, OpenMode.ForRead, False, True), BlockReference).BlockId = OwnerID Then OIdc.Add(itm)
                Next
                Return OIdc
        End Select
    End Function
#End Region
#Region "addnew Basic Entities in the current block"
    ''' <summary>
    ''' Add a line
    ''' </summary> 
    ''' <param name="startpoint">The start of the line</param>
    ''' <param name="endpoint">The end of the line</param>
    ''' <returns></returns>
    Public Function AddLine(startpoint As Point3d, endpoint As Point3d) As Line
        Dim res As New Line(startpoint, endpoint)
        ' The line goes into this block record, which needs write access.
        Me._acadBlock.UpgradeOpen()
        Me._acadBlock.AppendEntity(res)
        Me._acadTransaction.AddNewlyCreatedDBObject(res, True)
        Return res
    End Function

    ''' <summary>
    ''' Add polyline
    ''' </summary>
    ''' <param name="point2ds">The vertices of the polyline</param>
    ''' <returns></returns>
    Public Function AddPolyline(point2ds As List(Of Point2d)) As Teigha.DatabaseServices.Polyline
        ' Zero bulge and zero widths give straight segments. An empty list gives a polyline with
        ' no vertices.
        Dim res As New Teigha.DatabaseServices.Polyline(point2ds.Count)
        Dim i As Integer
        For Each point2d As Point2d In point2ds
            res.AddVertexAt(i, point2d, 0, 0, 0)
            i += 1
        Next
        ' The polyline is added to the drawing's current space, not to this block record.
        Me._AcadDrawing.CurSpace(OpenMode.ForRead).AppendEntity(res)
        Me._AcadDrawing.Transaction.AddNewlyCreatedDBObject(res, True)
        Return res
    End Function

#End Region
End Class

' Shared helpers for a BricsCAD add-in built on the Teigha database API. They read or write a path
' string kept in an Xrecord under the named objects dictionary, build block-reference selection
' filters from wildcard names, find objects by hex handle, set and restore system variables,
' convert points between UCS and WCS, prompt for points, import block definitions, and explode
' block references recursively. CreateSelectBlockFilter, both working ImportBlock overloads and
' ExplodeBlockToEntities return Nothing until Activate has set the shared _isActivated flag.
' SetVar and ReSetVars share two parallel lists, so each batch of SetVar calls should be closed by
' one ReSetVars. Methods taking an AcadDrawing work in its open transaction, while ImportBlock and
' UpdateAllBlockReferences open and commit their own through Commons1.NewTrans.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Public Class Commons2

    ''' <summary>
    ''' Parallel lists: arValue(i) holds the value that arVarName(i) had before SetVar changed it.
    ''' Both are Nothing until the first SetVar and again after ReSetVars.
    ''' </summary>
    Shared arVarName As List(Of String)
    Shared arValue As List(Of Object)
    ''' <summary>
    ''' Starts False and is only ever set to True by Activate, so once activation succeeds it lasts
    ''' for the rest of the session.
    ''' </summary>
    Friend Shared _isActivated As Boolean

    ''' <summary>
    ''' Activate some code 
    ''' </summary>
    ''' <param name="Password"></param>
    ''' <remarks>If Password is not correct, it won't activate</remarks>
    Public Shared Sub Activate(ByVal Password As String)
        ' A wrong password leaves the flag unchanged; it does not turn an earlier activation off.
        If Password = LocalizedStrings.ActivationKey() Then _isActivated = True
    End Sub

    ''' <summary>
    ''' LISP entry point. An optional first argument selects a write, while no argument means a
    ''' read. The result comes back as text, or as nil when the lookup gives Nothing.
    ''' </summary>
    <Teigha.Runtime.LispFunction("l+GetAssociatedSheetSetPath")>
    Public Shared Function lispGetAssSheetSetPath(ByVal args As ResultBuffer) As TypedValue
        Dim setnewpath As String = Nothing
        Try
            ' A missing or empty argument list throws here. The exception is swallowed, so
            ' setnewpath stays Nothing and the call only reads.
            Dim iarg As TypedValue() = args.AsArray()
            setnewpath = iarg(0).Value.ToString
        Catch
        End Try
        Dim result As String = GetAssociatedSheetSetPath(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database, setnewpath)
        Dim returnSetPath As TypedValue
        If result Is Nothing Then returnSetPath = New TypedValue(Teigha.Runtime.LispDataType.None) Else returnSetPath = New TypedValue(Teigha.Runtime.LispDataType.Text, result)
        Return returnSetPath
    End Function

    ''' <summary>
    ''' Reads, or writes when setnewpath is given, a text value in an Xrecord found under a
    ''' dictionary in the named objects dictionary. The argument may be written as key, separator,
    ''' path: for "K" &amp; PathSeparator &amp; "P", the dictionary key becomes "K" and the stored
    ''' path becomes "P". With no separator, or one at index 0, the whole string is the path and the
    ''' default sheet-set key is used. The return value is the text stored before the call, not the
    ''' new path.
    ''' </summary>
    Public Shared Function GetAssociatedSheetSetPath(ByVal data As Database, Optional ByVal setnewpath As String = Nothing) As String
        If data.NamedObjectsDictionaryId = ObjectId.Null Then Return LocalizedStrings.EmptyText()
        Dim ToolTR As Transaction = data.TransactionManager.StartTransaction
        Dim mainindex As String
        mainindex = LocalizedStrings.SheetSetDictionaryKey()
        If setnewpath <> LocalizedStrings.EmptyText() Then
            Dim separatorIndex As Integer = setnewpath.IndexOf(LocalizedStrings.PathSeparator())
            If separatorIndex > 0 Then
                mainindex = setnewpath.Substring(0, separatorIndex)
                setnewpath = setnewpath.Substring(separatorIndex + 1)
                ' Text such as "K" followed only by the separator leaves no path, so the call
                ' falls back to reading from dictionary "K".
                If setnewpath = LocalizedStrings.EmptyText() Then setnewpath = Nothing
            End If
        End If
        ' Any return inside this block disposes the transaction without Commit, so nothing created
        ' so far is kept.
        Using ToolTR
            'Get main Dic
            Dim nod As DBDictionary = ToolTR.GetObject(data.NamedObjectsDictionaryId, OpenMode.ForRead)
            'Get Main Index id
            Dim miid As ObjectId
            ' GetAt throws when the key is absent. The exception is ignored and miid stays Null,
            ' which the next test handles.
            Try
                miid = nod.GetAt(mainindex)
            Catch ex As Teigha.Runtime.Exception
            End Try
            ' A missing dictionary is created only when writing. A read returns EmptyText here,
            ' while a missing Xrecord further down makes a read return Nothing.
            If miid = ObjectId.Null Then
                If Not setnewpath Is Nothing Then
                    nod.UpgradeOpen()
                    Dim dic As New DBDictionary
                    miid = nod.SetAt(mainindex, dic)
                    ToolTR.AddNewlyCreatedDBObject(dic, True)
                Else
                    Return LocalizedStrings.EmptyText()
                End If
            End If

            'Get If id
            Dim mainDic As DBDictionary = TryCast(ToolTR.GetObject(miid, OpenMode.ForRead), DBDictionary)
            Dim iid As ObjectId
            Try
                iid = mainDic.GetAt(LocalizedStrings.SheetSetRecordKey())
            Catch
            End Try
            ' The Xrecord is created the same way, only when there is a path to store.
            If iid = ObjectId.Null Then
                If Not setnewpath Is Nothing Then
                    Dim newRecord As New Xrecord
                    mainDic.UpgradeOpen()
                    iid = mainDic.SetAt(LocalizedStrings.SheetSetRecordKey(), newRecord)
                    ToolTR.AddNewlyCreatedDBObject(newRecord, True)
                Else
                    Return Nothing
                End If
            End If
            Dim xres As Xrecord = TryCast(ToolTR.GetObject(iid, OpenMode.ForRead), Xrecord)
            ' The new buffer starts with the new path, so the written path always becomes the
            ' first entry.
            Dim dat As New ResultBuffer
            Dim res As String = Nothing
            If Not setnewpath Is Nothing Then
                dat.Add(New TypedValue(DxfCode.Text, setnewpath))
            End If
            If Not xres.Data Is Nothing Then
                ' When writing, the old text entries are dropped, the new path goes
                ' first, and all other entries keep their order. res is the first stored text when
                ' reading, but the last one when writing, since the loop does not exit.
                For Each i As TypedValue In xres.Data
                    If i.TypeCode = DxfCode.Text Then
                        res = i.Value.ToString
                        If setnewpath Is Nothing Then Exit For
                    Else
                        dat.Add(i)
                    End If
                Next
            End If
            ' When this test fails, the Using block ends without Commit and every object or data
            ' change made above is discarded.
            If setnewpath <> LocalizedStrings.EmptyText() Then
                xres.UpgradeOpen()
                xres.Data = dat
                ToolTR.Commit()
            End If

            ' Nothing when the record held no text entry, for example a record created during this
            ' call.
            Return res

        End Using
    End Function

    ''' <summary>
    ''' Appends one filter group for block name bname to arTypeValues and returns the same array.
    ''' Because the array is passed ByRef, the caller's variable is resized as well. The group holds
    ''' the open operator, the INSERT type, the group operator, bname, one prefixed anonymous name
    ''' per linked unnamed block, the close operator and the final operator.
    ''' </summary>
    Public Shared Function CreateSelectBlockFilter(ByVal bname As String, ByRef arTypeValues() As TypedValue, mDwg As AcadDrawing) As TypedValue()
        Dim arlinkedunnamedblock As New List(Of String)
        If Not _isActivated Then Return Nothing
        Dim aId As ObjectId
        ' Every block table record is tested. Both names are uppercased, so the Like wildcard
        ' match ignores case.
        For Each aId In mDwg.Blocks(OpenMode.ForRead)
            Dim blockEntry As New AcadBlock(mDwg.Transaction.GetObject(aId, OpenMode.ForRead), mDwg)
            If blockEntry.Block.Name.ToUpper Like bname.ToUpper Then
                ' The list is passed in and the returned list replaces it on each match.
                arlinkedunnamedblock = blockEntry.AllLinkedUnnamedBlocks(arlinkedunnamedblock)
            End If
        Next
        'Build the filter for selecting only the block references..
        Dim lengtharTypeValues As Integer = arTypeValues.Length
        ' The array grows by the anonymous-block count plus 6. Starting from an empty array with 2
        ' linked blocks gives indices 0 to 7: 0 open, 1 type, 2 group operator, 3 bname, 4 and 5
        ' anonymous names, 6 close, 7 final.
        ReDim Preserve arTypeValues(lengtharTypeValues - 1 + (arlinkedunnamedblock.Count) + 6)
        arTypeValues.SetValue(New TypedValue(DxfCode.Operator, LocalizedStrings.FilterOpenOperator()), lengtharTypeValues)
        arTypeValues.SetValue(New TypedValue(DxfCode.Start, LocalizedStrings.InsertTypeName()), lengtharTypeValues + 1)
        arTypeValues.SetValue(New TypedValue(DxfCode.Operator, LocalizedStrings.FilterGroupOperator()), lengtharTypeValues + 2)
        arTypeValues.SetValue(New TypedValue(DxfCode.BlockName, bname), lengtharTypeValues + 3)

        ' From here the index points at the last filled slot, and each step below adds 1 before
        ' writing.
        lengtharTypeValues = lengtharTypeValues + 3
        For Each blocka As String In arlinkedunnamedblock
            lengtharTypeValues = lengtharTypeValues + 1
            arTypeValues.SetValue(New TypedValue(DxfCode.BlockName, LocalizedStrings.AnonymousBlockPrefix() & blocka), lengtharTypeValues)
        Next

        lengtharTypeValues = lengtharTypeValues + 1
        arTypeValues.SetValue(New TypedValue(DxfCode.Operator, LocalizedStrings.FilterCloseOperator()), lengtharTypeValues)
        arTypeValues.SetValue(New TypedValue(DxfCode.Operator, LocalizedStrings.FilterFinalOperator()), lengtharTypeValues + 1)
        Return arTypeValues
    End Function

    ''' <summary>
    ''' Builds a filter from one or more block-name wildcards and asks the user for a selection. It
    ''' returns the selection set, or Nothing when the prompt ends with any status other than OK.
    ''' </summary>
    Public Shared Function SelectBlockRefs(mDwg As AcadDrawing, prompt As String, ByVal includedlockedlayers As Boolean, ByVal ParamArray bnamewildcards() As String) As Bricscad.EditorInput.SelectionSet
        Dim arnestedblockname As New List(Of String)
        Dim arTypeValues(-1) As TypedValue
        Dim promptresult As Bricscad.EditorInput.PromptSelectionResult

        ' With several wildcards, the groups built per wildcard are wrapped in an outer group
        ' operator here and a close operator after the loop. A single wildcard's group is used as
        ' it is.
        If bnamewildcards.Length > 1 Then
            ReDim Preserve arTypeValues(0)
            arTypeValues(0) = New TypedValue(DxfCode.Operator, LocalizedStrings.FilterGroupOperator())
        End If
        For Each bnamewildcard In bnamewildcards
            arTypeValues = CreateSelectBlockFilter(bnamewildcard, arTypeValues, mDwg)
        Next
        If bnamewildcards.Length > 1 Then
            Dim lengthArtypevalue As Integer = arTypeValues.Length
            ' Resizing to the old length adds exactly one slot at the end for the closing
            ' operator.
            ReDim Preserve arTypeValues(lengthArtypevalue)
            arTypeValues(lengthArtypevalue) = New TypedValue(DxfCode.Operator, LocalizedStrings.FilterCloseOperator())
        End If

        'Select the block refs, with option to select attributes
        Dim filter As New Bricscad.EditorInput.SelectionFilter(arTypeValues)
        Dim options As New Bricscad.EditorInput.PromptSelectionOptions
        options.MessageForAdding = prompt
        ' Objects on locked layers are rejected unless the caller asks to include them.
        options.RejectObjectsOnLockedLayers = Not includedlockedlayers

        promptresult = Commons1.ThisEditor.GetSelection(options, filter)

        'If the selection is cancelled or returns no results, exit
        If promptresult.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Return promptresult.Value
        Else : Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses handleText as hexadecimal, so "1A" gives handle 26. Text that is not hex throws a
    ''' FormatException from Convert.ToInt64, which lies outside the Try. A handle with no object in
    ''' the database gives Nothing.
    ''' </summary>
    Public Shared Function Handent(handleText As String, Adwg As AcadDrawing) As DBObject
        Dim decValue As Int64 = Convert.ToInt64(handleText, 16)
        Dim handlex As New Handle(decValue)
        Try
            ' False means no object id is created for a handle that is not found.
            Dim id As ObjectId = Adwg.Database.GetObjectId(False, handlex, 0)
            Return Adwg.Transaction.GetObject(id, OpenMode.ForRead)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For an ObjectId return type, Nothing is the default structure, so a failed lookup returns
    ''' ObjectId.Null.
    ''' </summary>
    Public Shared Function Handent(handle As Handle, Adwg As AcadDrawing) As ObjectId
        Try
            Dim id As ObjectId = Adwg.Database.GetObjectId(False, handle, 0)
            Return id
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets a system variable and remembers its old value so that ReSetVars can restore it. The old
    ''' value is read first. If either the read or the set throws, for an unknown name or a rejected
    ''' value, nothing is recorded and the error is swallowed.
    ''' </summary>
    Public Shared Sub SetVar(Varname As String, PreferValue As Object)
        Try
            Dim Prevalue As Object = Application.GetSystemVariable(Varname)
            Application.SetSystemVariable(Varname, PreferValue)
            If arVarName Is Nothing Then
                arVarName = New List(Of String)
                arValue = New List(Of Object)
            End If
            ' The same name may be recorded more than once; the order of entries matters for
            ' ReSetVars.
            arVarName.Add(Varname)
            arValue.Add(Prevalue)
        Catch
        End Try
    End Sub

    Public Shared Sub ReSetVars()
        Dim strname As String
        Dim strvalue As Object
        Dim i As Integer
        If Not arVarName Is Nothing Then
            ' Restores run newest first, so a variable set twice ends at the value it had before
            ' the first SetVar.
            arVarName.Reverse()
            arValue.Reverse()
            ' i moves through arValue in step with arVarName. A restore that throws is skipped,
            ' and the loop goes on.
            For Each strname In arVarName
                Try
                    strvalue = arValue(i)
                    Application.SetSystemVariable(strname, strvalue)
                Catch
                End Try
                i += 1
            Next
            ' Clearing both lists makes a second ReSetVars do nothing and gives the next SetVar a
            ' fresh start.
            arVarName = Nothing
            arValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' CurrentUserCoordinateSystem maps UCS coordinates to WCS. With a UCS origin at (10,0,0) and
    ''' axes parallel to the world, UCS point (1,2,0) becomes WCS (11,2,0).
    ''' </summary>
    Public Shared Function ToWCS(ByVal po As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
        Dim ucs As Matrix3d = Commons1.ThisEditor.CurrentUserCoordinateSystem
        Return po.TransformBy(ucs)
    End Function

    Public Shared Function ToUCS(ByVal po As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
        Dim ucs As Matrix3d = Commons1.ThisEditor.CurrentUserCoordinateSystem
        ' The inverse matrix reverses ToWCS, so in the same UCS the point (11,2,0) comes back as
        ' (1,2,0).
        Return po.TransformBy(ucs.Inverse)
    End Function

    Public Shared Function ToWCS(ByVal poList As List(Of Teigha.Geometry.Point3d)) As List(Of Teigha.Geometry.Point3d)
        Dim polistResult As New List(Of Point3d)
        For Each po As Point3d In poList
            polistResult.Add(ToWCS(po))
        Next
        Return polistResult
    End Function

    Public Shared Function ToUCS(ByVal poList As List(Of Teigha.Geometry.Point3d)) As List(Of Teigha.Geometry.Point3d)
        Dim polistResult As New List(Of Point3d)
        For Each po As Point3d In poList
            polistResult.Add(ToUCS(po))
        Next
        Return polistResult
    End Function

    ''' <summary>
    ''' Prompts for one point. It returns Nothing when the user cancels or presses Enter; AllowNone
    ''' makes Enter end with a status other than OK instead of being rejected. When toWCS is True,
    ''' basePo is taken as a WCS point and the result is returned in WCS. flatten sets Z to 0 after
    ''' any conversion.
    ''' </summary>
    Public Shared Function GetPointQuick(msg As String, Optional ByVal toWCS As Boolean = False, Optional ByVal flatten As Boolean = False, Optional ByVal basePo As Teigha.Geometry.Point3d? = Nothing) As Teigha.Geometry.Point3d?
        Dim options As New Bricscad.EditorInput.PromptPointOptions(msg)
        options.AllowNone = True
        If basePo IsNot Nothing Then
            If toWCS Then
                ' The editor draws the rubber band from a UCS point, so a WCS base point is
                ' converted first.
                options.BasePoint = Commons2.ToUCS(basePo.Value)
            Else
                options.BasePoint = basePo.Value
            End If

            options.UseBasePoint = True
        End If
        Dim pointResult As Bricscad.EditorInput.PromptPointResult = Commons1.ThisEditor.GetPoint(options)
        If pointResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Dim po As Teigha.Geometry.Point3d = pointResult.Value
            If toWCS Then po = Commons2.ToWCS(po)
            If flatten Then po = New Teigha.Geometry.Point3d(po.X, po.Y, 0)
            Return po
        Else : Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Copies the definition of block BlockName from SourceData into DestinationData. When
    ''' NoOverride is True and the destination already has that name, the existing id is returned
    ''' and nothing is copied. Any failure is rethrown with the CannotImportBlockError prefix, and
    ''' the destination transaction is then disposed uncommitted.
    ''' </summary>
    Public Shared Function ImportBlock(ByVal BlockName As String, SourceData As Teigha.DatabaseServices.Database, DestinationData As Teigha.DatabaseServices.Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False) As ObjectId
        If Not _isActivated Then Return Nothing

        Using destTrans As Transaction = Commons1.NewTrans(DestinationData)
            Dim bTable As BlockTable = New AcadDrawing(DestinationData, destTrans).Blocks(OpenMode.ForRead)

            If bTable.Has(BlockName) = True And NoOverride = True Then
                Return bTable(BlockName)
            Else
                Dim db As Database = Nothing
                Dim newBlockId As ObjectId = Nothing

                Using sourceTrans As Transaction = Commons1.NewTrans(SourceData)
                    Dim btsource As BlockTable = CType(sourceTrans.GetObject(SourceData.BlockTableId, OpenMode.ForRead), BlockTable)
                    Try
                        Dim oid As ObjectId = btsource(BlockName)
                        ' Wblock puts the one block into a temporary database. Its Insunits is set
                        ' from the block's Units so that the units carry through Insert and can be
                        ' copied onto the new definition.
                        db = SourceData.Wblock(oid)
                        Dim btr As BlockTableRecord = sourceTrans.GetObject(oid, OpenMode.ForWrite)
                        db.Insunits = btr.Units
                        ' The destination definition named BlockName is created from the temporary
                        ' database's contents.
                        newBlockId = DestinationData.Insert(BlockName, db, True)
                        btr = destTrans.GetObject(newBlockId, OpenMode.ForWrite)
                        btr.Units = db.Insunits
                        If db.AnnotativeDwg Then
                            btr.Annotative = AnnotativeStates.True
                        Else : btr.Annotative = AnnotativeStates.False
                        End If

                        ' This runs while destTrans is still open, inside its own nested
                        ' transaction.
                        If UpdateAllBlockReferences Then Commons2.UpdateAllBlockReferences(DestinationData, newBlockId)

                    Catch ex As Exception
                        Throw New Exception(LocalizedStrings.CannotImportBlockError() & ex.Message)
                    Finally
                        ' The definition is copied into the destination by Insert, so the temporary
                        ' database from Wblock is disposed here, also when the import fails.
                        If Not db Is Nothing Then db.Dispose()
                    End Try
                End Using
                ' Committed only after the source transaction has been disposed; an exception
                ' above skips this line.
                destTrans.Commit()
                Return newBlockId
            End If
        End Using
    End Function

    Public Shared Function ImportBlock(ByVal BlockDwgPath As String, DestData As Teigha.DatabaseServices.Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False) As ObjectId
        ' Passing False explicitly makes the call resolve to the five-parameter overload, with
        ' renaming turned off.
        Return ImportBlock(BlockDwgPath, DestData, NoOverride, UpdateAllBlockReferences, False)
    End Function

    ''' <summary>
    ''' Imports a DWG file as a block named after the file, so "C:\blocks\Door.dwg" becomes "Door".
    ''' When NoOverride is True and that block already exists, its id is returned and the file is
    ''' not read. Otherwise the file is opened through Commons1.OpenDwgAsHiddenDatabase, which may
    ''' also give back a Document. When it does, the document is locked and only the lock is
    ''' released afterwards; when it does not, the database itself is disposed.
    ''' </summary>
    Public Shared Function ImportBlock(ByVal BlockDwgPath As String, DestData As Teigha.DatabaseServices.Database, NoOverride As Boolean, Optional UpdateAllBlockReferences As Boolean = False, Optional ByVal RenameIfDwgHasBlockOfSimilarName As Boolean = False) As ObjectId
        If Not _isActivated Then Return Nothing

        Dim blockId As ObjectId
        Dim destTrans As Transaction = Commons1.NewTrans(DestData)
        Dim adw As New AcadDrawing(DestData, destTrans)
        Using destTrans
            Dim BlocksName As String = System.IO.Path.GetFileNameWithoutExtension(BlockDwgPath)
            Dim btb As BlockTable = adw.Blocks(OpenMode.ForWrite)
            Dim db As Database = Nothing
            If btb.Has(BlocksName) = False Or NoOverride = False Then
                If btb.Has(BlocksName) = True Then
                    blockId = btb(BlocksName)
                End If

                Dim mydoc As Bricscad.ApplicationServices.Document = Nothing

                ' A missing file throws before any database work starts.
                If Not FileIO.FileSystem.FileExists(BlockDwgPath) Then
                    Throw New Exception(LocalizedStrings.FileNotFoundError() & BlockDwgPath)
                End If

                ' Throws for a file name that is not a valid block name, before the file is opened
                ' or locked.
                SymbolUtilityServices.ValidateSymbolName(BlocksName, False)

                Dim oldlock As Bricscad.ApplicationServices.DocumentLock = Nothing
                Try
                    db = Commons1.OpenDwgAsHiddenDatabase(BlockDwgPath, mydoc)
                Catch ex As Exception
                    Throw New Exception(LocalizedStrings.CannotOpenFileError() & BlockDwgPath & LocalizedStrings.CannotOpenFileHint())
                End Try

                If Not mydoc Is Nothing Then
                    oldlock = mydoc.LockDocument
                End If

                Dim sourceTrans As Transaction = db.TransactionManager.StartTransaction
                Using sourceTrans
                    Dim sourceBlocks As BlockTable = sourceTrans.GetObject(db.BlockTableId, OpenMode.ForRead)
                    ' A block inside the source drawing with the same name as the file would clash
                    ' with the name used for the import. It is either renamed or the import stops
                    ' with DuplicateBlockNameError.
                    If sourceBlocks.Has(BlocksName) Then
                        If RenameIfDwgHasBlockOfSimilarName Then
                            Dim num As Integer = 1
                            Dim blocknameid As ObjectId = sourceBlocks(BlocksName)
                            Dim objbtr As BlockTableRecord = sourceTrans.GetObject(blocknameid, OpenMode.ForWrite)
                            Dim newblockname As String
                            ' num is raised before each try, so with NumberSeparator s the names
                            ' tried are "Door" & s & "2", then "3", and so on until one is unused.
                            Do
                                num = num + 1
                                newblockname = BlocksName & LocalizedStrings.NumberSeparator() & num.ToString
                            Loop Until sourceBlocks.Has(newblockname) = False
                            ' sourceTrans is never committed, so this rename only lasts while the
                            ' transaction is open, which covers the Insert below.
                            objbtr.Name = newblockname
                        Else
                            If mydoc Is Nothing Then db.Dispose() Else oldlock.Dispose()
                            Throw New Exception(LocalizedStrings.DuplicateBlockNameError() & BlocksName)
                        End If

                    End If
                    Try
                        blockId = DestData.Insert(BlocksName, db, True)
                        Dim newBlock As BlockTableRecord = destTrans.GetObject(blockId, OpenMode.ForWrite)
                        newBlock.Units = db.Insunits
                        If db.AnnotativeDwg Then
                            newBlock.Annotative = AnnotativeStates.True
                        Else : newBlock.Annotative = AnnotativeStates.False
                        End If
                        Exit Try
                    Catch ex As Teigha.Runtime.Exception
                        ' The source database, or for a document only its lock, is released before
                        ' the throw; destTrans is then disposed uncommitted.
                        If mydoc Is Nothing Then db.Dispose() Else oldlock.Dispose()
                        Throw New Exception(LocalizedStrings.CannotInsertBlockError() & BlocksName)
                    End Try
                End Using

                ' The normal path releases the same resource that the two error paths release.
                If mydoc Is Nothing Then
                    db.Dispose()
                Else : oldlock.Dispose()
                End If

                ' This runs after the source is released but before destTrans commits.
                If UpdateAllBlockReferences Then Commons2.UpdateAllBlockReferences(DestData, blockId)
            Else
                blockId = btb(BlocksName)
            End If
            destTrans.Commit()
        End Using
        Return blockId
    End Function

    ''' <summary>
    ''' Marks every reference to the block as graphically modified so that it is redrawn from the
    ''' current definition. The call does not change the references' geometry.
    ''' </summary>
    Public Shared Sub UpdateAllBlockReferences(ByVal Data As Database, BlockID As ObjectId)
        Using TR As Transaction = Commons1.NewTrans(Data)
            Dim btr As BlockTableRecord = TR.GetObject(BlockID, OpenMode.ForRead)
            btr.UpgradeOpen()
            ' Passing False for directOnly means references nested in other blocks are returned as
            ' well.
            Dim brids As ObjectIdCollection = btr.GetBlockReferenceIds(False, True)
            For Each brid As ObjectId In brids
                ' The final True opens references even when they lie on locked layers.
                Dim br As BlockReference = TR.GetObject(brid, OpenMode.ForWrite, False, True)
                br.RecordGraphicsModified(True)
            Next
            TR.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Explodes bref into the space that owns it and erases it. It returns the ids of the new
    ''' visible entities. A nested block reference whose effective name matches one of the
    ''' semicolon-separated wildcards is exploded again, to any depth, and its pieces are returned
    ''' in its place.
    ''' </summary>
    Public Shared Function ExplodeBlockToEntities(bref As BlockReference, mDwg As AcadDrawing, Optional ByVal wildcardfordeepX As String = "") As List(Of ObjectId)
        If Not _isActivated Then Return Nothing
        Dim btr As BlockTableRecord
        Dim entid, lastid As ObjectId
        Dim countentitiesbeforeexplode As Long
        Dim countentitiesafterexplode As Long

        ' bref.BlockId is the owning space, such as model space, not the block's definition.
        btr = mDwg.Transaction.GetObject(bref.BlockId, OpenMode.ForRead)

        For Each entid In btr
            countentitiesbeforeexplode += 1
        Next

        wildcardfordeepX = wildcardfordeepX.ToUpper
        ' Wildcards are separated by ';' and matched with Like against the effective name, both
        ' uppercased so the match ignores case; an empty string means no nested reference is
        ' exploded further.
        Dim arwildcard() As String = wildcardfordeepX.Split(";"c)

        ' After the counting loop, entid keeps the last id in the owning space. The second walk
        ' treats every entity after it as produced by the explode.
        lastid = entid
        bref.UpgradeOpen()
        Try
            bref.ExplodeToOwnerSpace()
        Catch ownerSpaceError As Exception
            Try
                Dim ndbo As New DBObjectCollection
                ' The fallback explodes in memory and appends only the visible pieces to the
                ' owning space.
                bref.Explode(ndbo)
                btr.UpgradeOpen()
                For Each obj As DBObject In ndbo
                    If CType(obj, Entity).Visible Then
                        btr.AppendEntity(obj)
                        mDwg.Transaction.AddNewlyCreatedDBObject(obj, True)
                    End If
                Next
            Catch fallbackError As Exception
                ' The message carries both failures, the owner-space explode first.
                Throw New Exception(LocalizedStrings.ExplodeError() & ownerSpaceError.Message & LocalizedStrings.MessageSeparator() & fallbackError.Message)
            End Try
        End Try

        Dim foundFirstEnt As Boolean = False
        Dim listexplode As New List(Of ObjectId)
        Dim listInnerblockref As New List(Of BlockReference)
        Dim inneridcollection As New ObjectIdCollection
        For Each entid In btr
            countentitiesafterexplode += 1
            ' The flag is set only after the comparison at the end of the loop body, so lastid
            ' itself is never collected.
            If foundFirstEnt Then
                Dim explodedentity As Entity = mDwg.Transaction.GetObject(entid, OpenMode.ForRead)
                If explodedentity.Visible Then
                    Dim innerHatch As Hatch = TryCast(explodedentity, Hatch)
                    If Not innerHatch Is Nothing Then
                        inneridcollection.Add(innerHatch.ObjectId)
                    End If
                End If

                If explodedentity.Visible Then
                    ' Without a wildcard, every visible new entity is returned, including nested
                    ' block references, left as they are.
                    If wildcardfordeepX <> LocalizedStrings.EmptyText() Then
                        Dim iblockref As BlockReference = TryCast(explodedentity, BlockReference)
                        If iblockref Is Nothing Then
                            listexplode.Add(entid)
                        Else
                            Dim innerReference As New AcadBlockReference(iblockref, mDwg)
                            Dim effName As String = innerReference.EffectiveName.ToUpper
                            Dim explodeThis As Boolean = False
                            For Each wildcard As String In arwildcard
                                If effName Like wildcard Then
                                    explodeThis = True
                                    Exit For
                                End If
                            Next
                            If explodeThis Then
                                listInnerblockref.Add(iblockref)
                            Else
                                listexplode.Add(entid)
                            End If
                        End If
                    Else
                        listexplode.Add(entid)
                    End If
                End If
            End If
            If entid = lastid Then foundFirstEnt = True
        Next
        Try
            ' A failure to erase the original reference is ignored.
            bref.Erase()
        Catch : End Try
        For Each innerBlockRef As BlockReference In listInnerblockref
            ' The same wildcard string is passed down. Pieces from nested references are added
            ' after this level's entities.
            Dim iInnerListExplode As List(Of ObjectId) = Commons2.ExplodeBlockToEntities(innerBlockRef, mDwg, wildcardfordeepX)
            listexplode.AddRange(iInnerListExplode)
        Next
        Return listexplode
    End Function

End Class

Imports BrimeBex.Tests.Drawings
Imports BrimeBex.Tests.DxfFiles

Public Class ImportInsertTests
    Public Sub New()
        Commons2._isActivated = True
    End Sub

    <Fact>
    Sub ImportBlock_CopiesABlockBetweenDrawings()
        Dim source As AcadDrawing = NewDrawing()
        Dim door As BlockTableRecord = AddBlock(source, "Door", New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)))
        door.Annotative = AnnotativeStates.True
        Dim target As AcadDrawing = NewDrawing()
        Dim id As ObjectId = Commons2.ImportBlock("Door", source.Database, target.Database, True)
        Dim imported As BlockTableRecord = Open(Of BlockTableRecord)(target.Database, id)
        Assert.Equal(("Door", AnnotativeStates.True), (imported.Name, imported.Annotative))
        Dim frame As BlockTableRecord = AddBlock(target, "Frame")
        AddReference(target, frame, imported, New Point3d(0, 0, 0))
        door.AppendEntity(New Hatch())
        Assert.True(id = Commons2.ImportBlock("Door", source.Database, target.Database, True))
        Assert.Single(Contents(target.Database, id))
        Assert.True(id = Commons2.ImportBlock("Door", source.Database, target.Database, False, True))
        Assert.Equal(2, Contents(target.Database, id).Count)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() Commons2.ImportBlock("Window", source.Database, target.Database, False))
        Assert.StartsWith(LocalizedStrings.CannotImportBlockError & "eKeyNotFound", ex.Message)
    End Sub

    <Fact>
    Sub ImportBlock_MakesAFileABlockNamedAfterIt()
        Dim path As String = WriteDxf("Door.dxf", 4, New Dictionary(Of String, String) From {{"Knob", LineDxf(0)}}, LineDxf(0) & InsertDxf("Knob", 5), 1)
        Dim target As Database = NewDrawing().Database
        Dim id As ObjectId = Commons2.ImportBlock(path, target, False, True)
        Dim door As BlockTableRecord = Open(Of BlockTableRecord)(target, id)
        Assert.Equal(("Door", UnitsValue.Millimeters, AnnotativeStates.True), (door.Name, door.Units, door.Annotative))
        Assert.Equal("Knob", CType(Contents(target, id)(1), BlockReference).Name)
        IO.File.Delete(path)
        Assert.True(id = Commons2.ImportBlock(path, target, True, False, False))
        Assert.Equal(LocalizedStrings.FileNotFoundError & path, Assert.ThrowsAny(Of Exception)(Function() Commons2.ImportBlock(path, target, False, False, False)).Message)
        Dim bad As String = IO.Path.Combine(Folder, "Bad.dxf")
        IO.File.WriteAllText(bad, "not a drawing")
        Assert.Equal(LocalizedStrings.CannotOpenFileError & bad & LocalizedStrings.CannotOpenFileHint, Assert.ThrowsAny(Of Exception)(Function() Commons2.ImportBlock(bad, target, False, False, False)).Message)
        Dim badName As String = WriteDxf("Do=or.dxf", 0, New Dictionary(Of String, String), LineDxf(0))
        Dim document As Document = Application.DocumentManager.Open(badName)
        Assert.Throws(Of Teigha.Runtime.Exception)(Function() Commons2.ImportBlock(badName, target, False, False, False))
        Assert.Equal(0, document.Locks)
    End Sub

    <Fact>
    Sub ImportBlock_RenamesTheFilesOwnBlockOfTheSameName()
        Dim blocks As New Dictionary(Of String, String) From {{"Gate", LineDxf(0)}, {"Gate_2", LineDxf(1)}}
        Dim path As String = WriteDxf("Gate.dxf", 0, blocks, InsertDxf("Gate", 0))
        Dim document As Document = Application.DocumentManager.Open(path)
        Dim target As Database = NewDrawing().Database
        Assert.StartsWith(LocalizedStrings.DuplicateBlockNameError, Assert.ThrowsAny(Of Exception)(Function() Commons2.ImportBlock(path, target, False, False, False)).Message)
        Assert.Equal(0, document.Locks)
        Dim id As ObjectId = Commons2.ImportBlock(path, target, False, False, True)
        Assert.Equal("Gate_3", CType(Contents(target, id).Single(), BlockReference).Name)
    End Sub

    <Fact>
    Sub ImportBlock_ReadsAFileOpenAsADocumentFromThatDocument()
        Dim path As String = WriteDxf("Shelf.dxf", 0, New Dictionary(Of String, String) From {{"Frame", ""}}, InsertDxf("Frame", 0))
        Dim document As Document = Application.DocumentManager.Open(path)
        Using transaction As Transaction = document.Database.TransactionManager.StartTransaction()
            CType(transaction.GetObject(document.Database.CurrentSpaceId, 0), BlockTableRecord).AppendEntity(New Hatch())
            transaction.Commit()
        End Using
        Dim target As AcadDrawing = NewDrawing()
        Dim shelf As ObjectId = Commons2.ImportBlock(path, target.Database, False, False, False)
        Assert.Equal(2, Contents(target.Database, shelf).Count)
        ' The target's Frame now holds Shelf, so Shelf can't be redefined to hold Frame.
        AddReference(target, Open(Of BlockTableRecord)(target.Database, target.Blocks(0)("Frame")), Open(Of BlockTableRecord)(target.Database, shelf), New Point3d(0, 0, 0))
        Assert.Equal(LocalizedStrings.CannotInsertBlockError & "Shelf", Assert.ThrowsAny(Of Exception)(Function() Commons2.ImportBlock(path, target.Database, False, False, False)).Message)
        Assert.Equal(0, document.Locks)
        document.Database.TransactionManager.StartTransaction().Dispose()
    End Sub

    <Fact>
    Sub InsertBlock_PlacesReferencesWithTheirAttributes()
        Dim drawing As AcadDrawing = NewDrawing()
        AddBlock(drawing, "Door", Attribute("NO", "1", New Point3d(1, 0, 0)), New AttributeDefinition With {.Tag = "MAKER", .Constant = True})
        Dim space As New AcadBlock(drawing.CurSpace(0), drawing)
        Dim working As Database = HostApplicationServices.WorkingDatabase
        Dim reference As BlockReference = Open(Of BlockReference)(drawing.Database, space.InsertBlock({5, 0, 0}, "Door", 2, 2, 2, Math.PI / 2))
        Assert.Same(working, HostApplicationServices.WorkingDatabase)
        Assert.Equal((5.0, Math.PI / 2, 2.0), (reference.Position.X, reference.Rotation, reference.ScaleFactors.Z))
        Dim noAttribute As AttributeReference = Open(Of AttributeReference)(drawing.Database, reference.AttributeCollection.Single())
        Assert.Equal(("NO", "1"), (noAttribute.Tag, noAttribute.TextString))
        AssertNear(New Point3d(5, 2, 0), noAttribute.Position)

        Dim path As String = WriteDxf("Window.dxf", 0, New Dictionary(Of String, String), LineDxf(0))
        Assert.Equal("Window", Open(Of BlockReference)(drawing.Database, space.InsertBlock({0, 0, 0}, path, 1, 1, 1, 0)).Name)
        Dim parent As AcadDrawing = NewDrawing()
        AddBlock(parent, "Chair", New Hatch())
        Dim chair As BlockReference = Open(Of BlockReference)(drawing.Database, space.InsertBlock("Chair", parent.Database, New Point3d(1, 1, 0), 3))
        Assert.Equal(("Chair", 3.0), (chair.Name, chair.ScaleFactors.Y))
        Assert.Equal("Door", space.InsertBlock("Door", New Point3d(0, 0, 0), OpenMode:=Teigha.DatabaseServices.OpenMode.ForWrite).Name)
    End Sub

    <Fact>
    Sub AllBlockReferences_CanBeLimitedToAnOwner()
        Dim drawing As AcadDrawing = NewDrawing()
        Dim door As BlockTableRecord = AddBlock(drawing, "Door")
        AddReference(drawing, drawing.CurSpace(0), door, New Point3d(0, 0, 0))
        AddReference(drawing, AddBlock(drawing, "Frame"), door, New Point3d(0, 0, 0))
        Dim block As New AcadBlock(door, drawing)
        Assert.Equal(2, block.AllBlockReferences().Count)
        Assert.Single(block.AllBlockReferences(drawing.Database.CurrentSpaceId))
    End Sub

    <Fact>
    Sub AddLineAndAddPolyline_GoToTheBlockAndToTheCurrentSpace()
        Dim drawing As AcadDrawing = NewDrawing()
        Dim block As New AcadBlock(AddBlock(drawing, "Door"), drawing)
        Assert.True(block.AddLine(New Point3d(0, 0, 0), New Point3d(1, 0, 0)).OwnerId = block.Block.ObjectId)
        Dim outline As Polyline = block.AddPolyline(New List(Of Point2d) From {New Point2d(0, 0), New Point2d(1, 1)})
        Assert.True(outline.OwnerId = drawing.Database.CurrentSpaceId)
    End Sub
End Class

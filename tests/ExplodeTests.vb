Imports BrimeBex.Tests.Drawings

Public Class ExplodeTests
    Private ReadOnly drawing As AcadDrawing = NewDrawing()
    Private ReadOnly space As BlockTableRecord

    Public Sub New()
        Commons2._isActivated = True
        space = drawing.CurSpace(0)
    End Sub

    <Fact>
    Sub Explode_AddsThePiecesToTheCurrentSpaceInWorldPosition()
        Dim knob As BlockTableRecord = AddBlock(drawing, "Knob")
        Dim door As BlockTableRecord = AddBlock(drawing, "Door", Attribute("NO", "1", New Point3d(1, 0, 0)), New BlockReference(New Point3d(2, 0, 0), knob.ObjectId))
        Dim reference As BlockReference = AddReference(drawing, space, door, New Point3d(10, 0, 0))
        reference.Rotation = Math.PI / 2
        Dim pieces As DBObjectCollection = New AcadBlockReference(reference, drawing).Explode()
        Assert.True(reference.IsErased)
        Assert.All(pieces, Sub(p) Assert.True(p.OwnerId = space.ObjectId))
        AssertNear(New Point3d(10, 1, 0), CType(pieces(0), AttributeDefinition).Position)
        AssertNear(New Point3d(10, 2, 0), CType(pieces(1), BlockReference).Position)
        Dim kept As BlockReference = AddReference(drawing, space, door, New Point3d(0, 0, 0))
        Call New AcadBlockReference(kept, drawing).Explode(True)
        Assert.False(kept.IsErased)
    End Sub

    ''' <summary>Door holds a line and references to Inner and Xy; Inner holds A and a hidden hatch, Xy holds B.</summary>
    Private Function NewDoor(scaleY As Double) As BlockReference
        Dim inner As BlockTableRecord = AddBlock(drawing, "Inner", Attribute("A", "", New Point3d(1, 0, 0)), New Hatch With {.Visible = False})
        Dim xy As BlockTableRecord = AddBlock(drawing, "Xy", Attribute("B", "", New Point3d(0, 0, 0)))
        Dim door As BlockTableRecord = AddBlock(drawing, "Door", New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)),
            New BlockReference(New Point3d(0, 0, 0), inner.ObjectId), New BlockReference(New Point3d(0, 0, 0), xy.ObjectId))
        Dim res As BlockReference = AddReference(drawing, space, door, New Point3d(0, 0, 0))
        res.ScaleFactors = New Scale3d(1, scaleY, 1)
        Return res
    End Function

    Private Function Explode(reference As BlockReference, wildcards As String) As String()
        Dim ids As List(Of ObjectId) = Commons2.ExplodeBlockToEntities(reference, drawing, wildcards)
        Assert.True(reference.IsErased)
        Assert.All(ids, Sub(id) Assert.True(Open(Of DBObject)(drawing.Database, id).OwnerId = space.ObjectId))
        Return ids.Select(Function(id) Open(Of DBObject)(drawing.Database, id)).Select(Function(e) If(TryCast(e, BlockReference)?.Name, If(TryCast(e, DBText)?.Tag, e.GetType().Name))).ToArray()
    End Function

    <Fact>
    Sub ExplodeBlockToEntities_ExplodesOneLevelOrTheNestedReferencesThatMatch()
        Assert.Equal({"Line", "Inner", "Xy"}, Explode(NewDoor(1), ""))
        Assert.Equal({"Line", "A", "B"}, Explode(NewDoor(1), "inner*;X?"))
    End Sub

    <Fact>
    Sub ExplodeBlockToEntities_FallsBackForANonUniformScale()
        Assert.Equal({"Line", "Xy", "A"}, Explode(NewDoor(2), "INNER"))
        Assert.DoesNotContain(space.Cast(Of ObjectId), Function(id) TypeOf Open(Of DBObject)(drawing.Database, id) Is Hatch)
    End Sub

    <Fact>
    Sub TransformBy_MovesTheReferenceAndEachAttributeOnce()
        Dim locked As AttributeDefinition = Attribute("LOCKED", "", New Point3d(1, 0, 0))
        locked.LockPositionInBlock = True
        AddBlock(drawing, "Door", locked, Attribute("FREE", "", New Point3d(2, 0, 0)))
        Dim reference As BlockReference = New AcadBlock(space, drawing).InsertBlock("Door", New Point3d(0, 0, 0))
        Call New AcadBlockReference(reference, drawing).TransformBy(New Matrix3d({1, 0, 0, 5, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1}))
        AssertNear(New Point3d(5, 0, 0), reference.Position)
        Dim positions = reference.AttributeCollection.Cast(Of ObjectId).Select(Function(id) Open(Of AttributeReference)(drawing.Database, id).Position.X)
        Assert.Equal({6.0, 7.0}, positions)
    End Sub
End Class

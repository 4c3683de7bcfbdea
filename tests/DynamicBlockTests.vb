Imports BrimeBex.Tests.Drawings

Public Class DynamicBlockTests
    Implements IDisposable
    Private ReadOnly drawing As AcadDrawing
    Private ReadOnly door, plain As BlockTableRecord

    ''' <summary>On the active drawing, taken back at the end: a dynamic Door, *U1 linked to it, and Plain.</summary>
    Public Sub New()
        Commons2._isActivated = True
        Dim data As Database = Application.DocumentManager.MdiActiveDocument.Database
        drawing = New AcadDrawing(data, data.TransactionManager.StartTransaction())
        door = AddBlock(drawing, "Door")
        door.DeclareDynamic("Width", 1, 1.0)
        door.DeclareDynamic("Count", 2, 3)
        door.DeclareDynamic("Flip", 3, 0S)
        plain = AddBlock(drawing, "Plain")
        Linked("*U1", "AcDbBlockRepBTag", door.Handle)
    End Sub

    Private Function Linked(name As String, application As String, handle As Object) As BlockTableRecord
        Dim res As BlockTableRecord = AddBlock(drawing, name)
        res.XData = New ResultBuffer(New TypedValue(1001, application), New TypedValue(1005, handle))
        Return res
    End Function

    Private Function Reference(block As String) As AcadBlockReference
        Dim record As BlockTableRecord = Open(Of BlockTableRecord)(drawing.Database, drawing.Blocks(0)(block))
        Return New AcadBlockReference(AddReference(drawing, drawing.CurSpace(0), record, New Point3d(0, 0, 0)), drawing)
    End Function

    <Fact>
    Sub EffectiveName_FollowsTheLinkToTheDynamicParent()
        Dim hexLinked As BlockTableRecord = Linked("*U2", "AcDbBlockRepETag", door.Handle.Value.ToString("X"))
        Assert.Equal("Door", New AcadBlock(hexLinked, drawing).EffectiveName())
        Dim unlinked As BlockTableRecord() = {AddBlock(drawing, "*U3"), Linked("*U4", "AcDbBlockRepBTag", New Handle(&HFFFF)), Linked("*U5", "OtherApp", door.Handle)}
        Assert.Equal({"*U3", "*U4", "*U5"}, unlinked.Select(Function(b) New AcadBlock(b, drawing).EffectiveName()))
        Assert.Equal({"X", "*U1", "*U2"}, New AcadBlock(door, drawing).AllLinkedUnnamedBlocks(New List(Of String) From {"X"}))
        Dim given As New List(Of String)
        Assert.Same(given, New AcadBlock(plain, drawing).AllLinkedUnnamedBlocks(given))
        Assert.Equal({"Door", "Door", "Plain", "*U3"}, {"Door", "*U1", "Plain", "*U3"}.Select(Function(b) Reference(b).EffectiveName()))
    End Sub

    <Fact>
    Sub GetDynProp_ReadsAndSetsTheReferencesOwnProperties()
        Dim representation As AcadBlockReference = Reference("*U1")
        Assert.Equal(1.0, representation.GetDynProp("width"))
        Assert.Equal(2.5, representation.GetDynProp("WIDTH", "2.5"))
        Assert.Equal(7, representation.GetDynProp("Count", 7))
        Assert.Equal(1S, representation.GetDynProp("Flip", 1))
        Assert.Null(representation.GetDynProp("Height"))
        Assert.Equal(1.0, Reference("Door").GetDynProp("Width"))
        Assert.Null(Reference("Plain").GetDynProp("Width"))
    End Sub

    <Fact>
    Sub GetAtts_FindsTagsExactlyOrByPatternAndSetsThem()
        AddBlock(drawing, "Tagged", Attribute("NO", "1", New Point3d(0, 0, 0)), Attribute("NAME1", "%<\AcVar Date>%", New Point3d(0, 0, 0)), Attribute("NAME2", "b", New Point3d(0, 0, 0)))
        Dim tagged As New AcadBlockReference(New AcadBlock(drawing.CurSpace(0), drawing).InsertBlock("Tagged", New Point3d(0, 0, 0)), drawing)
        Assert.Single(tagged.GetAtts("no"))
        Assert.Empty(tagged.GetAtts("NAME"))
        Assert.Equal("b", tagged.GetAttString("name2"))
        Assert.Null(tagged.GetAttString("none"))
        Dim names As List(Of ObjectId) = tagged.GetAtts("name#", "X")
        Assert.Equal({"X", "X"}, names.Select(Function(id) Open(Of AttributeReference)(drawing.Database, id)).Select(Function(a) a.TextString))
        Open(Of DBObject)(drawing.Database, names(1)).Erase()
        Assert.Single(tagged.GetAtts("NAME*"))
    End Sub

    <Fact>
    Sub SelectBlockRefs_TakesTheMatchingReferencesAndRepresentations()
        Dim expected As TypedValue() = {New TypedValue(-4, "<AND"), New TypedValue(0, "INSERT"), New TypedValue(-4, "<OR"), New TypedValue(2, "DOOR*"), New TypedValue(2, "`*U1"), New TypedValue(-4, "OR>"), New TypedValue(-4, "AND>")}
        Assert.Equal(expected, Commons2.CreateSelectBlockFilter("DOOR*", {}, drawing))
        Dim references As String() = {"Door", "*U1", "Plain"}.Select(Function(b) Reference(b).BlockReference.Name).ToArray()
        drawing.CurSpace(0).AppendEntity(New Line(New Point3d(0, 0, 0), New Point3d(1, 0, 0)))
        Assert.Equal({"Door", "*U1"}, Selected("door*"))
        Assert.Equal(references, Selected("DOOR", "plain"))
        Assert.Null(Commons2.SelectBlockRefs(drawing, "Pick", False, "Window"))
    End Sub

    Private Function Selected(ParamArray wildcards As String()) As IEnumerable(Of String)
        Return Commons2.SelectBlockRefs(drawing, "Pick", False, wildcards).GetObjectIds().Select(Function(id) Open(Of BlockReference)(drawing.Database, id).Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        drawing.Transaction.Dispose()
    End Sub
End Class

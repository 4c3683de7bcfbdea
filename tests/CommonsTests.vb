Imports BrimeBex.Tests.Drawings
Imports Bricscad.EditorInput
Imports System.IO

Public Class CommonsTests
    Private Shared Function Lisp(ParamArray texts As String()) As String
        Dim args As New ResultBuffer(texts.Select(Function(t) New TypedValue(Teigha.Runtime.LispDataType.Text, t)).ToArray())
        Dim result As TypedValue = Commons2.lispGetAssSheetSetPath(args)
        Return If(result.TypeCode = Teigha.Runtime.LispDataType.None, Nothing, result.Value)
    End Function

    <Fact>
    Sub Activate_RefusesEveryPasswordAndTheGatedJobsStayShut()
        Commons2._isActivated = False
        For Each password As String In {"BrimeBex", "", Nothing}
            Commons2.Activate(password)
        Next
        Assert.False(Commons2._isActivated)
        Dim drawing As AcadDrawing = NewDrawing()
        Dim block As BlockTableRecord = AddBlock(drawing, "Door")
        Dim reference As BlockReference = AddReference(drawing, drawing.CurSpace(0), block, New Point3d(0, 0, 0))
        Assert.Null(Commons2.CreateSelectBlockFilter("Door", {}, drawing))
        Assert.True(Commons2.ImportBlock("Door", drawing.Database, NewDrawing().Database, False).IsNull)
        Assert.True(Commons2.ImportBlock("Door.dxf", drawing.Database, False, False, False).IsNull)
        Assert.Null(Commons2.ExplodeBlockToEntities(reference, drawing))
        Dim constructors As Func(Of Object)() = {Function() New AcadBlock(block, drawing), Function() New AcadBlockReference(reference, drawing)}
        For Each construct As Func(Of Object) In constructors
            Try
                construct()
                Assert.Fail("constructed while locked")
            Catch ex As Exception
                Assert.Equal(2411, Err.Number)
            End Try
        Next
    End Sub

    <Fact>
    Sub SheetSetPath_IsReadWrittenAndKeyed()
        Assert.Equal("", Lisp())
        Assert.Null(Lisp("C:\sets\plan.dst"))
        Assert.Equal("C:\sets\plan.dst", Lisp())
        Assert.Equal("C:\sets\plan.dst", Lisp("C:\sets\new.dst"))
        Assert.Null(Lisp("MyKey|D:\sets\b.dst"))
        Assert.Equal("D:\sets\b.dst", Lisp("MyKey|"))
        Assert.Equal("C:\sets\new.dst", Lisp())
    End Sub

    <Fact>
    Sub SheetSetPath_WithoutRecordIsNilAndAnEmptyArgumentChangesNothing()
        Dim data As Database = NewDrawing().Database
        Using transaction As Transaction = data.TransactionManager.StartTransaction()
            CType(transaction.GetObject(data.NamedObjectsDictionaryId, 0), DBDictionary).SetAt("Other", New DBDictionary)
            transaction.Commit()
        End Using
        Assert.Null(Commons2.GetAssociatedSheetSetPath(data, "Other|"))
        Assert.Null(Commons2.GetAssociatedSheetSetPath(data, ""))
        Assert.Equal("", Commons2.GetAssociatedSheetSetPath(data))
    End Sub

    <Fact>
    Sub Handent_FindsByHexTextOrHandle()
        Dim drawing As AcadDrawing = NewDrawing()
        Dim line As New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0))
        drawing.CurSpace(0).AppendEntity(line)
        Assert.Same(line, Commons2.Handent(line.Handle.Value.ToString("X"), drawing))
        Assert.Null(Commons2.Handent("FFFF", drawing))
        Assert.Throws(Of FormatException)(Function() Commons2.Handent("not hex", drawing))
        Assert.True(Commons2.Handent(line.Handle, drawing) = line.ObjectId)
        Assert.True(Commons2.Handent(New Handle(&HFFFF), drawing).IsNull)
    End Sub

    <Fact>
    Sub SetVar_IsUndoneByReSetVarsOnce()
        Commons2.SetVar("ORTHOMODE", 1S)
        Commons2.SetVar("NOSUCHVARIABLE", 1S)
        Commons2.SetVar("OSMODE", 0S)
        Assert.Equal(1S, Application.GetSystemVariable("ORTHOMODE"))
        Commons2.ReSetVars()
        Assert.Equal(0S, Application.GetSystemVariable("ORTHOMODE"))
        Assert.Equal(4133S, Application.GetSystemVariable("OSMODE"))
        Application.SetSystemVariable("ORTHOMODE", 1S)
        Commons2.ReSetVars()
        Assert.Equal(1S, Application.GetSystemVariable("ORTHOMODE"))
        Application.SetSystemVariable("ORTHOMODE", 0S)
    End Sub

    ''' <summary>A UCS moved to (10, 0, 0) and turned a quarter about Z.</summary>
    Private Shared Sub WithUcs(body As Action)
        Commons1.ThisEditor.CurrentUserCoordinateSystem = New Matrix3d({0, -1, 0, 10, 1, 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
        Try
            body()
        Finally
            Commons1.ThisEditor.CurrentUserCoordinateSystem = Matrix3d.Identity
        End Try
    End Sub

    <Fact>
    Sub ToWcsAndToUcs_MapBetweenTheSystems()
        WithUcs(Sub()
                    Assert.Equal(New Point3d(10, 1, 2), Commons2.ToWCS(New Point3d(1, 0, 2)))
                    Assert.Equal(New Point3d(1, 0, 2), Commons2.ToUCS(New Point3d(10, 1, 2)))
                    Dim points As New List(Of Point3d) From {New Point3d(1, 0, 0), New Point3d(0, 1, 0)}
                    Assert.Equal({New Point3d(10, 1, 0), New Point3d(9, 0, 0)}, Commons2.ToWCS(points))
                    Assert.Equal(points, Commons2.ToUCS(Commons2.ToWCS(points)))
                End Sub)
    End Sub

    <Fact>
    Sub GetPointQuick_ReadsTypedPoints()
        Dim shown As New StringWriter()
        Console.SetOut(shown)
        Console.SetIn(New StringReader("1,0,5" & vbLf & "2,3" & vbLf & vbLf))
        WithUcs(Sub()
                    Assert.Equal(New Point3d(10, 1, 0), Commons2.GetPointQuick("Corner", True, True, New Point3d(10, 1, 0)))
                    Assert.Equal(New Point3d(2, 3, 0), Commons2.GetPointQuick("Corner"))
                    Assert.Null(Commons2.GetPointQuick("Corner"))
                    Assert.Null(Commons2.GetPointQuick("Corner"))
                End Sub)
        Assert.Contains("Corner (base 1,0,0)", shown.ToString())
    End Sub
End Class

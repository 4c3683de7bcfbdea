' The host's state is shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Builds the drawings that the tests work on.</summary>
Module Drawings
    Function NewDrawing() As AcadDrawing
        Dim data As New Database(True, True)
        Return New AcadDrawing(data, data.TransactionManager.StartTransaction())
    End Function

    Function AddBlock(drawing As AcadDrawing, name As String, ParamArray entities As Entity()) As BlockTableRecord
        Dim record As New BlockTableRecord With {.Name = name}
        drawing.Blocks(Teigha.DatabaseServices.OpenMode.ForWrite).Add(record)
        For Each e As Entity In entities
            record.AppendEntity(e)
        Next
        Return record
    End Function

    Function AddReference(drawing As AcadDrawing, owner As BlockTableRecord, block As BlockTableRecord, position As Point3d) As BlockReference
        Dim res As New BlockReference(position, block.ObjectId)
        owner.AppendEntity(res)
        Return res
    End Function

    Function Open(Of T As DBObject)(data As Database, id As ObjectId) As T
        Using transaction As Transaction = data.TransactionManager.StartTransaction()
            Return CType(transaction.GetObject(id, 0), T)
        End Using
    End Function

    Function Contents(data As Database, id As ObjectId) As List(Of DBObject)
        Return Open(Of BlockTableRecord)(data, id).Cast(Of ObjectId).Select(Function(e) Open(Of DBObject)(data, e)).ToList()
    End Function

    Sub AssertNear(expected As Point3d, actual As Point3d)
        Assert.Equal(expected.ToArray(), actual.ToArray(), New PrecisionComparer())
    End Sub

    Private Class PrecisionComparer
        Implements IEqualityComparer(Of Double)

        Public Overloads Function Equals(x As Double, y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
            Return Math.Abs(x - y) < 0.000000001
        End Function

        Public Overloads Function GetHashCode(obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
            Return 0
        End Function
    End Class

    Function Attribute(tag As String, text As String, position As Point3d) As AttributeDefinition
        Return New AttributeDefinition With {.Tag = tag, .TextString = text, .Position = position}
    End Function
End Module

''' <summary>Writes drawings in the DXF text form that the stand-in reads.</summary>
Module DxfFiles
    Friend ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory("brimebex").FullName

    Function Pairs(ParamArray codesAndValues As Object()) As String
        Return String.Join(vbLf, codesAndValues) & vbLf
    End Function

    Function LineDxf(x As Double) As String
        Return Pairs(0, "LINE", 10, x, 20, 0, 11, x + 1, 21, 0)
    End Function

    Function InsertDxf(name As String, x As Double) As String
        Return Pairs(0, "INSERT", 2, name, 10, x, 20, 0)
    End Function

    Function WriteDxf(fileName As String, units As Integer, blocks As Dictionary(Of String, String), entities As String, Optional annotative As Integer = 0) As String
        Dim text As String = Pairs(0, "SECTION", 2, "HEADER", 9, "$INSUNITS", 70, units, 9, "$ANNOTATIVEDWG", 70, annotative, 0, "ENDSEC", 0, "SECTION", 2, "BLOCKS")
        For Each block As KeyValuePair(Of String, String) In blocks
            text &= Pairs(0, "BLOCK", 2, block.Key) & block.Value & Pairs(0, "ENDBLK")
        Next
        Dim path As String = IO.Path.Combine(Folder, fileName)
        IO.File.WriteAllText(path, text & Pairs(0, "ENDSEC", 0, "SECTION", 2, "ENTITIES") & entities & Pairs(0, "ENDSEC", 0, "EOF"))
        Return path
    End Function
End Module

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

    Function Attribute(tag As String, text As String, position As Point3d) As AttributeDefinition
        Return New AttributeDefinition With {.Tag = tag, .TextString = text, .Position = position}
    End Function
End Module

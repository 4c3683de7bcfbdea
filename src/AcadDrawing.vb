''' <summary>
''' A drawing's database with the transaction that its objects are opened through.
''' </summary>
Public Class AcadDrawing

    Public Sub New(database As Database, transaction As Transaction)
        Me.Database = database
        Me.Transaction = transaction
    End Sub

    Public ReadOnly Property Database As Database
    Public ReadOnly Property Transaction As Transaction

    ''' <summary>The block table, opened through this drawing's transaction.</summary>
    Public Function Blocks(mode As Teigha.DatabaseServices.OpenMode) As BlockTable
        Return CType(Transaction.GetObject(Database.BlockTableId, mode), BlockTable)
    End Function

    ''' <summary>The record of the current space, opened through this drawing's transaction.</summary>
    Public Function CurSpace(mode As Teigha.DatabaseServices.OpenMode) As BlockTableRecord
        Return CType(Transaction.GetObject(Database.CurrentSpaceId, mode), BlockTableRecord)
    End Function
End Class

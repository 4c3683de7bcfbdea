' Stand-in for BricsCAD's .NET API (Teigha.Runtime), not the host: the members that BrimeBex calls.
Namespace Teigha.Runtime
    ''' <summary>Marks a method that the host offers to LISP under GlobalName.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public ReadOnly Property GlobalName As String
    End Class

    Public Enum LispDataType
        None = 5000
        Text = 5005
    End Enum

    ''' <summary>Every error the stand-in raises.</summary>
    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace

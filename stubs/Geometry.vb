' Stand-in for BricsCAD's .NET API (Teigha.Geometry), not the host: the members that BrimeBex calls.
Namespace Teigha.Geometry
    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Return leftSide * Me
        End Function

        Public Function ToArray() As Double()
            Return {X, Y, Z}
        End Function
    End Structure

    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    Public Structure Scale3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
    End Structure

    ''' <summary>A 4 by 4 matrix, given row by row; the default value is the identity.</summary>
    Public Structure Matrix3d
        Private ReadOnly data As Double()

        Public Sub New(data As Double())
            Me.data = CType(data.Clone(), Double())
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        Friend Function Item(row As Integer, column As Integer) As Double
            If data Is Nothing Then Return If(row = column, 1, 0)
            Return data(row * 4 + column)
        End Function

        ''' <summary>Gauss-Jordan elimination with partial pivoting.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    a(r, c) = Item(r, c)
                Next
                a(r, r + 4) = 1
            Next
            For c As Integer = 0 To 3
                Dim pivot As Integer = c
                For r As Integer = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(pivot, c)) Then pivot = r
                Next
                If a(pivot, c) = 0 Then Throw New Teigha.Runtime.Exception("eNotInvertible")
                Dim d As Double = a(pivot, c)
                For k As Integer = 0 To 7
                    Dim t As Double = a(c, k)
                    a(c, k) = a(pivot, k) / d
                    If pivot <> c Then a(pivot, k) = t
                Next
                For r As Integer = 0 To 3
                    Dim f As Double = a(r, c)
                    If r <> c AndAlso f <> 0 Then
                        For k As Integer = 0 To 7
                            a(r, k) -= f * a(c, k)
                        Next
                    End If
                Next
            Next
            Dim res(15) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    res(r * 4 + c) = a(r, c + 4)
                Next
            Next
            Return New Matrix3d(res)
        End Function

        Public Shared Operator *(leftSide As Matrix3d, point As Point3d) As Point3d
            Dim v As Double() = point.ToArray()
            Dim res(2) As Double
            For r As Integer = 0 To 2
                res(r) = leftSide.Item(r, 0) * v(0) + leftSide.Item(r, 1) * v(1) + leftSide.Item(r, 2) * v(2) + leftSide.Item(r, 3)
            Next
            Return New Point3d(res(0), res(1), res(2))
        End Operator
    End Structure
End Namespace

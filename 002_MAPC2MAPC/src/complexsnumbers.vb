' Provides a complex number structure and functions that add, subtract, multiply and divide such
' values. Each returns a new value through its implicit function-name result.
Option Explicit On
Option Strict Off
Imports System.Math
Module complexsnumbers
    Structure complex
        Dim rr As Double ' real part
        Dim ii As Double ' imaginary part
    End Structure
    Friend Function add(ByVal a As complex, ByVal b As complex) As complex
        add.rr = a.rr + b.rr
        add.ii = a.ii + b.ii
    End Function

    Friend Function subtract(ByVal a As complex, ByVal b As complex) As complex
        subtract.rr = a.rr - b.rr
        subtract.ii = a.ii - b.ii
    End Function

    Friend Function multiply(ByVal a As complex, ByVal b As complex) As complex
        multiply.rr = a.rr * b.rr - a.ii * b.ii
        multiply.ii = a.ii * b.rr + a.rr * b.ii
    End Function

    ''' <summary>
    ''' Scales both parts by a real factor. divide uses this overload to apply 1/|b|².
    ''' </summary>
    Friend Function multiply(ByVal a As complex, ByVal b As Double) As complex
        multiply.rr = a.rr * b
        multiply.ii = a.ii * b
    End Function

    Friend Function divide(ByVal a As complex, ByVal b As complex) As complex
        Dim c As complex
        c.rr = b.rr
        c.ii = -b.ii
        ' Multiplies by the conjugate, then scales by 1/|b|². For (1+2i)/(1+1i): (1+2i)(1−1i) =
        ' 3+1i, and times 1/2 gives 1.5+0.5i. A zero b gives infinite or NaN parts rather than an
        ' exception.
        divide = multiply(multiply(a, c), 1 / (c.rr * c.rr + c.ii * c.ii))
    End Function
End Module ' complex

''' <summary>
''' Builds a 6-by-6 nodal mass matrix with MassW on the first three diagonal entries and zero
''' everywhere else.
''' </summary>
Public Class MassMatrix

    Public MASS(6, 6) As Double
    Public MassW As Double
    Sub MCALC()

        For E = 1 To 6
            For i = 1 To 6
                MASS(E, i) = 0.0#
            Next
            If E <= 3 Then MASS(E, E) = MassW
        Next

    End Sub
End Class

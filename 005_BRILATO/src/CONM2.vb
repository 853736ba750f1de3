''' <summary>
''' ELM.CalSet fills only CID and M; the inertia fields stay 0 there.
''' </summary>
Public Class CONM2
    Public CID As Integer
    Public M As Double

    Public X1 As Double
    Public X2 As Double
    Public X3 As Double
    Public I11 As Double
    Public I21 As Double
    Public I22 As Double
    Public I31 As Double
    Public I32 As Double
    Public I33 As Double
End Class

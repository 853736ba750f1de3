Public Class TotalElmFD
    Public NFree As Integer
    Public U As Double()
    Public UN As Double()
    Public Ud As Double()
    Public Udd As Double()
    Public NuK As Integer
    '節点ばねマトリックスの宣言部の初期値が与えられているのか？
    Public K As Double()
    Public K0 As Double()
    Public Up As Double()
    Public X0 As Double()
    Public Y0 As Double()
    ''' <summary>
    ''' Upper bounds of 3 make these 4x4 matrices, indices 0 to 3.
    ''' </summary>
    Public T1(3, 3) As Double
    Public T2(3, 3) As Double
    '
    Public NNN As Double
    '  
    Public UZOBN As Double()

    Public Ue As Double()
    ''' <summary>
    ''' Starts empty and grows by one array per Add.
    ''' </summary>
    Public STEPUe As List(Of Double()) = New List(Of Double())
    '
    Public Sub ReDimU()
        ' ReDim without Preserve replaces every array with zeros, each with upper bound NFree, so
        ' NFree+1 slots from index 0, and calling it again discards earlier values.
        ReDim Me.U(NFree) : ReDim Me.Ud(NFree) : ReDim Me.Udd(NFree) : ReDim Me.Up(NFree) : ReDim Me.X0(NFree) : ReDim Me.Y0(NFree)
        ReDim Me.UZOBN(NFree) : ReDim Me.UN(NFree) : ReDim Ue(NFree)

    End Sub

    ''' <summary>
    ''' Also clears K and K0, so any values must be loaded into K0 after this call.
    ''' </summary>
    Public Sub ReDimK()
        ReDim Me.K(NuK) : ReDim Me.K0(NuK)
    End Sub

    ''' <summary>
    ''' Copies indices 1..NuK. ReDimK must have sized both arrays.
    ''' </summary>
    Public Sub KeqK0()
        For i = 1 To NuK
            Me.K(i) = Me.K0(i)
        Next
    End Sub

End Class

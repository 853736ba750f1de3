''' <summary>
''' Material record whose G follows E / (2(1 + NU)). Setting EC recomputes G, and CALC1 fills G only
''' when it is below 0.0001. The creep run sets ConFunc, CREEP_ELM, DTimeI and STNO per material.
''' </summary>
Public Class MAT1
    Public MAT_NO As Integer
    Public TITLE As String
    Public E As Double
    Public G As Double
    Public NU As Double
    Public ALF As Double
    Public MiTuDo As Double
    Public ITYPE As Integer
    Public G11 As Double
    Public G12 As Double
    Public G13 As Double
    Public G22 As Double
    Public G23 As Double
    Public G33 As Double

    '#### 追加（マルチステップ対応）
    Public CREEP_ELM As Boolean = False
    Public ConFunc As New CreepClass1

    Public Property DTimeI As Double


    '### 架設Step 追加

    Public STNO As Integer = 1000000

    ''' <summary>
    ''' E.g. NU = 0.25 and EC = 200 give G = 200 / 2.5 = 80, so NU must be set first.
    ''' </summary>
    Public Property EC As Double
        Get
            EC = E
        End Get
        Set(value As Double)
            E = value
            G = E / (2.0# * (1.0# + NU))
        End Set
    End Property
    Sub CALC1()
        If G < 0.0001 Then
            G = E / (2.0# * (1.0# + NU))
        End If
    End Sub

End Class

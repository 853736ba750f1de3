''' <summary>
''' Holds one element: type string ETYPE, node numbers GN, free count IFREE and the type's data
''' object. CalSet takes the element's field values in order and, by ETYPE, sets TEU.NFree and
''' TEU.NuK before ReDimU and ReDimK, fills GN and builds a CBAR, CBUSH, CQUAD4, RBE2 or CONM2.
''' ETYPE must be set before CalSet, and any other type leaves the element unchanged. Calling CalSet
''' twice appends the nodes to GN again.
''' </summary>
Public Class ELM
    Public ETYPE As String
    Public E_NO As Integer
    Public DMY_ELM As Boolean = False
    Public DMY_ELM2 As Boolean = False
    Public StepNO As Integer = 0

    Public CREEP_ELM As Boolean = False

    Public PRO_NO As Integer   '########################################## クリープ用
    Public GN As New List(Of Integer)
    Public IFREE As Integer
    Public CBAR As CBAR
    Public CBUSH As CBUSH
    Public RBE2 As RBE2
    Public CONM2 As CONM2
    Public CQUAD4 As CQUAD4
    ''' <summary>
    ''' CalSet sets the sizes: NFree is 12 for CBAR and CBUSH, 24 for CQUAD4, and 6 for RBE2 and
    ''' CONM2.
    ''' </summary>
    Public TEU As New TotalElmFD

    Public Sub CalSet(S As IEnumerable(Of XElement))

        Dim GVF As Boolean
        ' GVF is true with three or fewer fields or when the fourth is "GV". Then S(2) is read as
        ' GV; otherwise S(2)–S(4) are three coordinates and GV is 0. Only CBAR and CBUSH use it.
        If S.Count <= 3 Then
            GVF = True
        ElseIf S(3).Value.Trim = "GV" Then
            GVF = True
        Else
            GVF = False
        End If

        If ETYPE = "CBAR" Then
            '# X軸方向の座標のみ。要素方向

            TEU.NFree = 12
            TEU.NuK = 3
            TEU.ReDimU()
            TEU.ReDimK()


            GN.Add(CInt(S(0).Value))
            GN.Add(CInt(S(1).Value))
            IFREE = 6
            CBAR = New CBAR
            If GVF Then
                CBAR.GV = CIntTT(S(2).Value)
            Else
                CBAR.X1 = CDblTT(S(2).Value)
                CBAR.X2 = CDblTT(S(3).Value)
                CBAR.X3 = CDblTT(S(4).Value)
                CBAR.GV = 0
            End If

            ' Trailing fields are optional and default to 0, e.g. seven fields set PA and PB and
            ' leave all six offsets at 0.
            If S.Count > 5 Then CBAR.PA = CIntTT(S(5).Value) Else CBAR.PA = 0
            If S.Count > 6 Then CBAR.PB = CIntTT(S(6).Value) Else CBAR.PB = 0
            If S.Count > 7 Then CBAR.ExI = CDblTT(S(7).Value) Else CBAR.ExI = 0
            If S.Count > 8 Then CBAR.EyI = CDblTT(S(8).Value) Else CBAR.EyI = 0
            If S.Count > 9 Then CBAR.EzI = CDblTT(S(9).Value) Else CBAR.EzI = 0
            If S.Count > 10 Then CBAR.ExJ = CDblTT(S(10).Value) Else CBAR.ExJ = 0
            If S.Count > 11 Then CBAR.EyJ = CDblTT(S(11).Value) Else CBAR.EyJ = 0
            If S.Count > 12 Then CBAR.EzJ = CDblTT(S(12).Value) Else CBAR.EzJ = 0

        ElseIf ETYPE = "CBUSH" Then
            TEU.NFree = 12
            TEU.NuK = 6
            TEU.ReDimU()
            TEU.ReDimK()
            GN.Add(CInt(S(0).Value))
            GN.Add(CInt(S(1).Value))
            IFREE = 6
            CBUSH = New CBUSH
            If GVF Then
                CBUSH.GV = CIntTT(S(2).Value)
            Else
                CBUSH.X1 = CDblTT(S(2).Value)
                CBUSH.X2 = CDblTT(S(3).Value)
                CBUSH.X3 = CDblTT(S(4).Value)
                CBUSH.GV = 0
            End If

        ElseIf ETYPE = "CQUAD4" Then
            TEU.NFree = 24
            TEU.NuK = 2
            TEU.ReDimU()
            TEU.ReDimK()

            ' Four node numbers only; no further field is read.
            GN.Add(CInt(S(0).Value))
            GN.Add(CInt(S(1).Value))
            GN.Add(CInt(S(2).Value))
            GN.Add(CInt(S(3).Value))
            IFREE = 6
            CQUAD4 = New CQUAD4

        ElseIf ETYPE = "RBE2" Then
            TEU.NFree = 6
            TEU.NuK = 0
            TEU.ReDimU()
            TEU.ReDimK()
            GN.Add(CInt(S(0).Value))
            RBE2 = New RBE2
            RBE2.GN = GN(0)
            RBE2.CM = S(1).Value
            ' i runs from 3 to S.Count and reads S(i - 1), so every field from index 2 on goes
            ' into GM; with two fields GM stays empty.
            For i As Integer = 3 To S.Count
                RBE2.GM.Add(CInt(S(i - 1)))
            Next
            ' RBE2 gets IFREE 0; every other handled type gets 6.
            IFREE = 0
        ElseIf ETYPE = "CONM2" Then
            TEU.NFree = 6
            TEU.NuK = 0
            TEU.ReDimU()
            TEU.ReDimK()
            GN.Add(CInt(S(0).Value))
            CONM2 = New CONM2
            IFREE = 6
            CONM2.CID = CIntTT(S(1).Value)
            CONM2.M = CDblTT(S(2).Value)

        End If


    End Sub


End Class

' Holds one load case read from an XML element: a number, a title, and six Hashtables of load
' records keyed by Integer, each reached through an indexed property whose setter adds a new key
' or replaces an existing one. XMLtoDATA walks the element's children once and branches on each
' child's name. For each qualifying grandchild it builds a record and stores it through the
' matching property under the record's own number, so a later entry with the same number replaces
' an earlier one. Children with other names are ignored, and fields keep their earlier values when
' their element is absent.
Imports <xmlns:jl="">

Public Class LOAD
    Public FORCE_Hash As New Hashtable
    Public MOMENT_Hash As New Hashtable
    Public TEMPPRB_Hash As New Hashtable
    Public GRAV_Hash As New Hashtable
    Public SPCD_Hash As New Hashtable
    Public DBEAM_Hash As New Hashtable

    Public LOAD_NO As Integer
    Public TITLE As String


    ''' <summary>
    ''' This is the default property, so instance(i) reads or writes the FORCE table. The getter
    ''' yields Nothing for an absent key, because a Hashtable returns null instead of throwing. The
    ''' setter adds a new key or overwrites an existing one.
    ''' </summary>
    Default Public Property FORCE(ByVal i As Integer) As FORCE
        Get
            'データの取り出し。
            Return FORCE_Hash.Item(i)
        End Get
        Set(ByVal Value As FORCE)
            'データの設定。
            If FORCE_Hash.ContainsKey(i) Then
                FORCE_Hash.Item(i) = Value
            Else
                FORCE_Hash.Add(i, Value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same add-or-replace pattern as FORCE, here over MOMENT_Hash. The TEMPPRB, GRAV,
    ''' SPCD and DBEAM properties below follow it too.
    ''' </summary>
    Public Property MOMENT(ByVal i As Integer) As MOMENT
        Get
            'データの取り出し。
            Return MOMENT_Hash.Item(i)
        End Get
        Set(ByVal Value As MOMENT)
            'データの設定。
            If MOMENT_Hash.ContainsKey(i) Then
                MOMENT_Hash.Item(i) = Value
            Else
                MOMENT_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property TEMPPRB(ByVal i As Integer) As TEMPPRB
        Get
            'データの取り出し。
            Return TEMPPRB_Hash.Item(i)
        End Get
        Set(ByVal Value As TEMPPRB)
            'データの設定。
            If TEMPPRB_Hash.ContainsKey(i) Then
                TEMPPRB_Hash.Item(i) = Value
            Else
                TEMPPRB_Hash.Add(i, Value)
            End If
        End Set
    End Property
    Public Property GRAV(ByVal i As Integer) As GRAV
        Get
            'データの取り出し。
            Return GRAV_Hash.Item(i)
        End Get
        Set(ByVal Value As GRAV)
            'データの設定。
            If GRAV_Hash.ContainsKey(i) Then
                GRAV_Hash.Item(i) = Value
            Else
                GRAV_Hash.Add(i, Value)
            End If
        End Set
    End Property
    Public Property SPCD(ByVal i As Integer) As SPCD
        Get
            'データの取り出し。
            Return SPCD_Hash.Item(i)
        End Get
        Set(ByVal Value As SPCD)
            'データの設定。
            If SPCD_Hash.ContainsKey(i) Then
                SPCD_Hash.Item(i) = Value
            Else
                SPCD_Hash.Add(i, Value)
            End If
        End Set
    End Property
    Public Property DBEAM(ByVal i As Integer) As DBEAM
        Get
            'データの取り出し。
            Return DBEAM_Hash.Item(i)
        End Get
        Set(ByVal Value As DBEAM)
            'データの設定。
            If DBEAM_Hash.ContainsKey(i) Then
                DBEAM_Hash.Item(i) = Value
            Else
                DBEAM_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Sub XMLtoDATA(ByVal DAT As XElement)
        Dim L_ As XElement
        For Each L_ In DAT.Elements()
            ' Each string converts to an XName with no namespace, so a child element in a
            ' namespace does not match any branch.
            If L_.Name = "荷重番号" Then
                ' CInt throws on text that is not numeric.
                LOAD_NO = CInt(L_.Value)
            ElseIf L_.Name = "タイトル" Then
                TITLE = L_.Value
            ElseIf L_.Name = "節点集中荷重" Then
                Dim FR_ As XElement
                For Each FR_ In L_.Elements()
                    ' Grandchildren with fewer than two attributes are skipped. If an attribute
                    ' read below is absent, it returns Nothing, which CInt and CDbl turn into 0.
                    If FR_.Name = "FORCE" And FR_.Attributes.Count > 1 Then
                        Dim FOR_ As New FORCE
                        FOR_.G_NO = CInt(FR_.@G_NO)
                        FOR_.N1 = CDbl(FR_.@N1)
                        FOR_.N2 = CDbl(FR_.@N2)
                        FOR_.N3 = CDbl(FR_.@N3)
                        ' The record is stored under its own G_NO, so when two FORCE entries share
                        ' a G_NO only the later one remains.
                        Me.FORCE(FOR_.G_NO) = FOR_
                    ElseIf FR_.Name = "MOMENT" And FR_.Attributes.Count > 1 Then
                        Dim MOM_ As New MOMENT
                        MOM_.G_NO = CInt(FR_.@G_NO)
                        MOM_.N1 = CDbl(FR_.@N1)
                        MOM_.N2 = CDbl(FR_.@N2)
                        MOM_.N3 = CDbl(FR_.@N3)
                        Me.MOMENT(MOM_.G_NO) = MOM_
                    End If
                Next
            ElseIf L_.Name = "温度荷重" Then
                Dim PR_ As XElement
                For Each PR_ In L_.Elements()
                    If PR_.Name = "TEMPPRB" And PR_.Attributes.Count > 1 Then
                        Dim PRB_ As New TEMPPRB
                        PRB_.E_NO = CInt(PR_.@E_NO)
                        PRB_.TA = CDbl(PR_.@TA)
                        ' A missing TB reads as Nothing, which VB's = treats as equal to an empty
                        ' string, so this branch runs then too. For example, TA="20" with no TB
                        ' gives TB, TP1A, TP1B, TP2A and TP2B all equal to 20.
                        If PR_.@TB = "" Then
                            PRB_.TB = PRB_.TA
                            PRB_.TP1A = PRB_.TA
                            PRB_.TP1B = PRB_.TA
                            PRB_.TP2A = PRB_.TA
                            PRB_.TP2B = PRB_.TA
                        Else
                            ' Once TB is present, the four TP values are read as well, and any
                            ' absent one becomes 0.
                            PRB_.TB = CDbl(PR_.@TB)
                            PRB_.TP1A = CDbl(PR_.@TP1A)
                            PRB_.TP1B = CDbl(PR_.@TP1B)
                            PRB_.TP2A = CDbl(PR_.@TP2A)
                            PRB_.TP2B = CDbl(PR_.@TP2B)
                        End If
                        Me.TEMPPRB(PRB_.E_NO) = PRB_
                    End If

                Next

            ElseIf L_.Name = "初期変位" Then
                Dim DB_ As XElement
                For Each DB_ In L_.Elements()
                    If DB_.Name = "DBEAM" And DB_.Attributes.Count > 1 Then
                        Dim DBM_ As New DBEAM
                        DBM_.E_NO = CInt(DB_.@E_NO)
                        ' Positions 1 to 12 are always filled, from U1 through U12.
                        DBM_(1) = CDbl(DB_.@U1)
                        DBM_(2) = CDbl(DB_.@U2)
                        DBM_(3) = CDbl(DB_.@U3)
                        DBM_(4) = CDbl(DB_.@U4)
                        DBM_(5) = CDbl(DB_.@U5)
                        DBM_(6) = CDbl(DB_.@U6)
                        DBM_(7) = CDbl(DB_.@U7)
                        DBM_(8) = CDbl(DB_.@U8)
                        DBM_(9) = CDbl(DB_.@U9)
                        DBM_(10) = CDbl(DB_.@U10)
                        DBM_(11) = CDbl(DB_.@U11)
                        DBM_(12) = CDbl(DB_.@U12)
                        ' Positions 13 to 24 are filled only when U13 is present and non-empty;
                        ' otherwise they keep whatever a new DBEAM holds.
                        If DB_.@U13 <> "" Then
                            DBM_(13) = CDbl(DB_.@U13)
                            DBM_(14) = CDbl(DB_.@U14)
                            DBM_(15) = CDbl(DB_.@U15)
                            DBM_(16) = CDbl(DB_.@U16)
                            DBM_(17) = CDbl(DB_.@U17)
                            DBM_(18) = CDbl(DB_.@U18)
                            DBM_(19) = CDbl(DB_.@U19)
                            DBM_(20) = CDbl(DB_.@U20)
                            DBM_(21) = CDbl(DB_.@U21)
                            DBM_(22) = CDbl(DB_.@U22)
                            DBM_(23) = CDbl(DB_.@U23)
                            DBM_(24) = CDbl(DB_.@U24)
                        End If
                        Me.DBEAM(DBM_.E_NO) = DBM_
                    End If
                Next

            ElseIf L_.Name = "重力荷重" Then
                Dim FR_ As XElement
                For Each FR_ In L_.Elements()
                    If FR_.Name = "GRAV" And FR_.Attributes.Count > 1 Then
                        Dim FOR_ As New GRAV
                        FOR_.CID_NO = CInt(FR_.@CID_NO)
                        FOR_.N1 = CDbl(FR_.@N1)
                        FOR_.N2 = CDbl(FR_.@N2)
                        FOR_.N3 = CDbl(FR_.@N3)

                        ' GRAV records are keyed by CID_NO instead of a G_NO, so entries with the
                        ' same CID_NO replace one another.
                        Me.GRAV(FOR_.CID_NO) = FOR_
                    End If
                Next
            ElseIf L_.Name = "強制運動値" Then
                Dim SP_ As XElement
                For Each SP_ In L_.Elements()
                    If SP_.Name = "SPCD" And SP_.Attributes.Count > 1 Then
                        Dim SPC_ As New SPCD
                        SPC_.G_NO = CInt(SP_.@G_NO)
                        ' C1 is stored as the raw attribute string without conversion, unlike D1.
                        SPC_.C1 = SP_.@C1
                        SPC_.D1 = CDbl(SP_.@D1)
                        Me.SPCD(SPC_.G_NO) = SPC_
                    End If
                Next
            End If
        Next
    End Sub
End Class

' Holds data records for per node-DOF values, point material indices, spectrum input and load
' cases, and gives only SPCSpectrum any behaviour. SPCSpectrum.XMLREAD fills three HOKAN3 tables
' from one XML element, each keyed on the same T_No values, with U, Ud and Udd as the paired
' values. StCase only collects a case's numbers, title and load lists.
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Xml.Linq


Public Structure TotalNodeFD
    '**************************************************
    '     Total Node-DOF Data Entry
    '**************************************************
    Public BC As Byte             'BC=0:Free,=1:Fixed
    Public U As Double           'Yj
    ' ISP0..
    Public UN As Double
    Public Ud As Double          'Yj'
    Public Udd As Double         'Yj''
    Public DU As Double
    Public DUd As Double
    Public DUdd As Double
    Public F As Double           'P
    Public R As Double
    Public ISK As Integer         'Node-Dof
    Public NP As Integer          'Point
    Public P0() As Integer  'Point No
    Public DB() As Double 'Delay [in Sec]
End Structure

Public Structure MATINDX
    '*****************************
    '    Point Information(IPNT)
    '*****************************
    'MAT No
    Public No As Integer  'No = -1 : UNDEFINE NODE ( or TRASH CAN Point)
    Public FN As Byte     'FN=0 : Normal Point , FN<>0 : Special Points
End Structure

Public Class SPCSpectrum
    Public NOD As List(Of Integer) = New List(Of Integer)
    Public FRE As List(Of Integer) = New List(Of Integer)
    Public FU As HOKAN3 = New HOKAN3
    Public FUd As HOKAN3 = New HOKAN3
    Public FUdd As HOKAN3 = New HOKAN3
#Region "Read"
    ''' <summary>
    ''' NP is set on all three tables from a count of SPDATA children before any point is stored, so
    ''' the tables agree on size. NOD and FRE children are parsed as integers and appended in
    ''' document order, and any other child is ignored.
    ''' </summary>
    Public Sub XMLREAD(M2 As XElement)
        ' <SPDATA T_No="1" U="1.3825253325407562" Ud="-1.5679030704390826" Udd="2.22356731670249" />
        Dim spf As XName = "SPDATA"
        FU.NP = (From el In M2.Elements Where el.Name = spf).Count
        FUd.NP = FU.NP
        FUdd.NP = FU.NP
        FU.IHOK = 11 : FUd.IHOK = 1 : FUdd.IHOK = 1
        Dim J As Integer = 0
        For Each XY In M2.Elements
            If XY.Name = "NOD" Then
                NOD.Add(Integer.Parse(XY.Value))
            ElseIf XY.Name = "FRE" Then
                FRE.Add(Integer.Parse(XY.Value))
            ElseIf XY.Name = spf Then
                ' J is raised before use, so points are stored from index 1. For example, three
                ' SPDATA elements fill indices 1 to 3, which matches NP = 3.
                J = J + 1
                FU.X(J) = CDbl(XY.@T_No) : FU.Y(J) = CDbl(XY.@U)
                FUd.X(J) = FU.X(J) : FUd.Y(J) = CDbl(XY.@Ud)
                FUdd.X(J) = CDbl(XY.@T_No) : FUdd.Y(J) = CDbl(XY.@Udd)
            End If
        Next
        ' CALL1 runs only when there are at least two points. With zero or one SPDATA element, the
        ' tables keep their values, but CALL1 is never called on them.
        If FU.NP > 1 Then
            FU.CALL1()
            FUd.CALL1()
            FUdd.CALL1()
        End If
    End Sub
#End Region
    'Case for SPC
End Class

Public Class StCase
    Public ST_NO As Integer    'St_No
    Public SPC_NO As Integer   'Spectrum NO
    Public CASENO As Integer   'CaseNo
    Public TITLE As String   '   Title
    Public LOADNO As List(Of Integer) = New List(Of Integer)
    Public LOADBai As List(Of Double) = New List(Of Double)
    '   Ratio (8F15.3)

End Class

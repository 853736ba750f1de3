Option Strict On
Public Class MPCMAT
    Public IIMAX As Integer
    Public JJMAX As Integer
    Public IINEW(64) As Integer
    Public JJNEW(64) As Integer
    Public BMAT(64, 64) As Double
    Private MAT2(64, 64) As Double
    Public MAT1(,) As Double
    ''' <summary>
    ''' Records one entry BB of the transformation matrix at row MM, giving each distinct DOF number
    ''' LL its own compact column, numbered from 1 up to 64.
    ''' </summary>
    Public Sub BMAKE(ByVal MM As Integer, ByVal LL As Integer, ByVal BB As Double)
        Dim I, JJ As Integer
        '共通DOFの確認
        JJ = 0
        ' JJ stays 0 when LL has not been seen; on a fresh object, a first call with LL=7 makes
        ' column 1.
        For I = 1 To JJMAX
            If JJNEW(I) = LL Then
                JJ = I
                Exit For
            End If
        Next
        '新規DOFの場合の処理
        If JJ = 0 Then
            JJMAX = JJMAX + 1
            JJ = JJMAX
            JJNEW(JJ) = LL
            IINEW(JJ) = JJ
        End If
        If IIMAX < MM Then
            IIMAX = MM
        End If
        BMAT(MM, JJ) = BB
    End Sub
    ''' <summary>
    ''' Replaces MAT1, which must be set beforehand, with transpose(BMAT)*MAT1*BMAT: IIMAX square
    ''' in, JJMAX square out.
    ''' </summary>
    Public Sub CALCMAT()
        Dim I, J, K As Integer
        For I = 1 To IIMAX
            For J = 1 To JJMAX
                MAT2(I, J) = 0.0#
                For K = 1 To IIMAX
                    MAT2(I, J) = MAT2(I, J) + MAT1(I, K) * BMAT(K, J)
                Next
            Next
        Next
        ' MAT2 holds MAT1*BMAT, so MAT1 can now be overwritten.
        For I = 1 To JJMAX
            For J = 1 To JJMAX
                MAT1(I, J) = 0.0#
                For K = 1 To IIMAX
                    MAT1(I, J) = MAT1(I, J) + BMAT(K, I) * MAT2(K, J)
                Next
            Next
        Next
    End Sub
End Class

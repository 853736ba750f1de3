Option Explicit On

Imports System.Xml.Linq
Imports System.IO
Imports System.Text.RegularExpressions

Public Class CSVtoXMLClass1

    Public XFILE As XDocument
    Public CSVFILENAME As String
    Public XMLFILENAME As String
    Public Sub New()
        XFILE = New XDocument(
            New XDeclaration("1.0", "Shift_JIS", Nothing),
            New XElement("ROOT")
        )

    End Sub

    Public Sub CALC1()
        Console.WriteLine("システム　CSVtoXML  Ver 2010.10.14")

        Dim CDATA1 As String = ""
        Dim SR As StreamReader
        Dim CSVSTR1() As String = {"a", "b", "c"}
        Dim CSVSTR2() As String
        Dim CSVSTR3() As String


        Dim CNT As Integer
        Dim CNT1 As Integer
        Dim KK As Integer

        Dim XNOD(10) As XElement
        Dim XITEM As XElement

        CNT = 0


        SR = New StreamReader(CSVFILENAME, System.Text.Encoding.GetEncoding("Shift_JIS"))
        Dim OPT As Integer = 1
        XNOD(CNT) = XFILE.Root
        '複数行あり	

        Do

            CDATA1 = SR.ReadLine()
            ' In VB an empty string equals Nothing, so a blank line ends the read as well as end
            ' of file.
            If CDATA1 = Nothing Then Exit Do

            CSVSTR1 = CDATA1.Split(",")
            CNT1 = CSVSTR1.Count
            ' An OPT1 row only sets the mode: a blank second cell gives 0. Setting CNT1 = 0 then
            ' skips the column scan, so the row builds nothing. Only OPT = 1 picks the
            ' repeated-element form below.
            If CSVSTR1(0).Trim = "OPT1" Then
                If CSVSTR1(1).Trim = "" Then
                    OPT = 0
                Else
                    OPT = CSVSTR1(1)
                End If

                CNT1 = 0

            End If

            For I = 0 To CNT1 - 1
                ' Record block: the following rows are records keyed by column I. This loop leaves
                ' only by GoTo, so the header never reaches the element branch below, and the row
                ' that stops the block is dropped. A blank stopping line ends just the block,
                ' because an empty string IsNot Nothing.
                If CSVSTR1(I).IndexOf("_NO") > -1 Or CSVSTR1(I).Trim = "class" Then
                    Do
                        CDATA1 = SR.ReadLine()
                        If CDATA1 = Nothing Then GoTo EXIT_SUB1
                        CSVSTR2 = CDATA1.Split(",")
                        If CSVSTR2.Count - 1 < I Then GoTo EXIT_SUB1
                        If CSVSTR2(I).Trim = "" Then GoTo EXIT_SUB1
                        ' A filled key means an earlier record already used this element. Adding
                        ' it to XNOD(I-1) again appends a copy, because it already has a parent.
                        ' That copy becomes current, with its child elements removed and its
                        ' attributes kept until the columns below overwrite them.
                        If XNOD(I).Attributes(CSVSTR1(I).Trim).Count > 0 Then
                            If XNOD(I).Attribute(CSVSTR1(I).Trim).Value <> "" Then
                                XNOD(I - 1).Add(XNOD(I))
                                XNOD(I) = XNOD(I - 1).Elements.Last
                                XNOD(I).Elements.Remove()

                            End If

                        End If
                        ' A record shorter than its header reads its missing cells as blank.
                        If CSVSTR2.Count < CSVSTR1.Count Then CSVSTR2 = (CDATA1 & New String(","c, CSVSTR1.Count - CSVSTR2.Count)).Split(",")
                        For K = I To CSVSTR1.Count - 1


                            If CSVSTR1(K).Trim <> "" Then
                                '2007/10/18
                                If CSVSTR1(K).IndexOf("()") > 1 Then
                                    CSVSTR3 = CSVSTR1(K).Split("(")
                                    KK = K
                                    Do Until KK > CSVSTR2.Count - 1 OrElse CSVSTR2(KK).Trim = ""
                                        XNOD(I).Add(New XElement(CSVSTR3(0).Trim, CSVSTR2(KK).Trim()))
                                        KK = KK + 1
                                    Loop

                                ElseIf CSVSTR1(K).Trim = "text" Then
                                    XNOD(I).Value = CSVSTR2(K).Trim
                                Else
                                    ' Any other header, the key column included, becomes an
                                    ' attribute. A blank cell sets it to an empty value.
                                    XNOD(I).SetAttributeValue(CSVSTR1(K).Trim, CSVSTR2(K).Trim)
                                End If
                            End If
                        Next
                    Loop
                End If

                ' Later rows are transposed: column I+1 names a child and each cell from I+2 on
                ' holds its value. Each value with no "テーブル" element yet creates one. For
                ' example, rows ",x,1,2" and ",y,3,4" at I=0 give
                ' <テーブル><x>1</x><y>3</y></テーブル><テーブル><x>2</x><y>4</y></テーブル>.
                If CSVSTR1(I).IndexOf("テーブル") > -1 Then
                    ' Elements made by an earlier block of the same name are passed over.
                    KK = XNOD(I).Elements(CSVSTR1(I).Trim).Count
                    ' Like the record block, this loop leaves only by GoTo and drops the stopping
                    ' row. It stops at end of input, a blank line, a row with fewer than I+2
                    ' cells, or a blank cell in column I+1.
                    Do
                        CDATA1 = SR.ReadLine()
                        If CDATA1 = Nothing Then GoTo EXIT_SUB1
                        CSVSTR2 = CDATA1.Split(",")

                        If CSVSTR2.Count - 1 < I + 1 Then GoTo EXIT_SUB1
                        If CSVSTR2(I + 1).Trim = "" Then GoTo EXIT_SUB1
                        CSVSTR2 = CDATA1.Split(",")
                        For K1 = I + 2 To CSVSTR2.Count - 1
                            '"テーブル"の　右タグが空白ならば脱出
                            If CSVSTR2(K1).Trim = "" Then Exit For
                            ' KK + K1 - I - 2 is the index of this value's table element. When it
                            ' equals the current count, that element does not exist yet, so one is
                            ' appended first.
                            If XNOD(I).Elements(CSVSTR1(I).Trim).Count = KK + K1 - I - 2 Then
                                XNOD(I).Add(New XElement(CSVSTR1(I).Trim()))

                            End If


                            XNOD(I).Elements(CSVSTR1(I).Trim)(KK + K1 - I - 2).Add(New XElement(CSVSTR2(I + 1).Trim, CSVSTR2(K1).Trim))
                        Next

                    Loop

                End If

                If CSVSTR1(I).Trim <> "" Then
                    If I < CSVSTR1.Count - 1 AndAlso CSVSTR1(I + 1).Trim <> "" Then

                        If OPT = 1 Then
                            KK = 1
                            Do
                                ' For example, color,red,blue gives
                                ' <color>red</color><color>blue</color>, and the last of these
                                ' becomes the parent for deeper rows.
                                If I + KK > CSVSTR1.Count - 1 OrElse CSVSTR1(I + KK).Trim = "" Then Exit Do
                                XNOD(I).Add(New XElement(CSVSTR1(I).Trim, CSVSTR1(I + KK).Trim))
                                KK = KK + 1
                            Loop While KK <= 65000

                        Else

                            ' Cells from I+1 are read as name/value pairs until a blank name. A
                            ' final name with no value cell after it is not used. For example,
                            ' item,ID_NO,5,kind,A gives <item ID_NO="5" kind="A"/>.
                            If CSVSTR1(I + 1).IndexOf("_NO") > -1 Then
                                XITEM = New XElement(CSVSTR1(I).Trim)
                                For K = I + 1 To CSVSTR1.Count - 2 Step 2
                                    If CSVSTR1(K).Trim = "" Then Exit For
                                    XITEM.SetAttributeValue(CSVSTR1(K).Trim, CSVSTR1(K + 1).Trim)
                                Next
                                XNOD(I).Add(XITEM)

                            Else
                                ' The rest of the row becomes one text value. Spaces of both
                                ' widths are removed and trailing commas stripped, so memo,a b,c,,
                                ' gives <memo>ab,c</memo>.
                                Dim strJoin = String.Join(",", CSVSTR1, I + 1, CSVSTR1.Count - (I + 1))
                                strJoin = strJoin.Replace(" ", "")
                                strJoin = strJoin.Replace("　", "")
                                strJoin = Regex.Replace(strJoin, ",*$", "", RegexOptions.Singleline)
                                XNOD(I).Add(New XElement(CSVSTR1(I).Trim, strJoin))

                            End If
                        End If

                    Else
                        XNOD(I).Add(New XElement(CSVSTR1(I).Trim))
                    End If

                    XNOD(I + 1) = XNOD(I).Elements.Last

                    Exit For
                End If
            Next

EXIT_SUB1:
        Loop While CDATA1 IsNot Nothing

        SR.Close()
        If XMLFILENAME <> "" Then
            Dim STR1 As String
            ' The _NOxxx and _0_ markers are cut from names and values alike before the text is
            ' parsed again. With no XMLFILENAME nothing is saved, and XFILE keeps the markers.
            STR1 = XFILE.ToString.Replace("_NOxxx", "")
            STR1 = STR1.Replace("_0_", "")

            XFILE = XDocument.Parse(STR1)
            XFILE.Save(XMLFILENAME)

        End If

    End Sub
End Class

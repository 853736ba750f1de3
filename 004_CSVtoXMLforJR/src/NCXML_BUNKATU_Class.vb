' Splits each grandchild of the root of an XML file into one element per マーク_Attribute child it
' holds, and writes the result next to the input with _NC before .xml. Each root child is copied
' with its attributes only. For each split position, a child whose name repeats exactly as many
' times as マーク_Attribute gives its value at that position, while other children give their own
' value to every split. Child names ending in _Attribute become attributes without the suffix, and
' nested children are rebuilt the same way down to four levels below the grandchild.
Imports System.Xml.Linq

Public Class NCXML_BUNKATU_Class

    Public XMLFILENAME As String
    Sub RUN1()
        Dim XDOC1 As XDocument
        Dim XRESULT As XDocument = New XDocument( _
            New XDeclaration("1.0", "Shift_JIS", Nothing), _
            New XElement("ROOT"))
        XDOC1 = XDocument.Load(XMLFILENAME)
        Dim XITEM1 As XElement
        Dim XITEM2 As XElement
        Dim XITEM3 As XAttribute
        Dim XITEM4 As XElement
        Dim CNT As Integer
        Dim SPOS As Integer

        Dim VAL1 As String
        Dim SUB1 As String
        Dim XITEM5 As XElement
        Dim XITEM6 As XElement
        Dim SUB2 As String
        Dim XITEM7 As XElement
        Dim XITEM8 As XElement
        Dim SUB3 As String
        Dim XITEM9 As XElement
        Dim XITEM10 As XElement
        Dim SUB4 As String
        Dim XITEM11 As XElement
        Dim XITEM12 As XElement

        Console.WriteLine("システム　NCXML表変換  Ver 2010.5.7")

        For Each XITEM1 In XDOC1.Root.Elements
            ' Empty-string content makes the element serialize as a start and end tag even when
            ' nothing is added. Its child content is rebuilt below rather than copied.
            XITEM2 = New XElement(XITEM1.Name, "")
            For Each XITEM3 In XITEM1.Attributes
                XITEM2.Add(New XAttribute(XITEM3.Name, XITEM3.Value))
            Next
            For Each XITEM4 In XITEM1.Elements
                ' CNT is the number of split copies. A grandchild with no マーク_Attribute child
                ' yields none, so it is left out of the result.
                CNT = XITEM4.Elements("マーク_Attribute").Count()
                For SPOS = 1 To CNT
                    XITEM5 = New XElement(XITEM4.Name, "")
                    For Each XITEM6 In XITEM4.Elements
                        SUB1 = XITEM6.Name.ToString()

                        ' With exactly CNT children of this name, split SPOS takes the SPOS-th
                        ' one. Among repeated names with another count, the last one processed
                        ' wins, since SetAttributeValue and SetElementValue overwrite. For
                        ' example, マーク_Attribute values A and B with one qty of 3 give <row
                        ' マーク="A"><qty>3</qty></row> and <row マーク="B"><qty>3</qty></row>.
                        If XITEM4.Elements(SUB1).Count = CNT Then
                            VAL1 = XITEM4.Elements(SUB1)(SPOS - 1).Value
                        Else
                            VAL1 = XITEM6.Value
                        End If
                        ' IndexOf > 1 needs at least two characters before _Attribute. Every
                        ' occurrence of the suffix is removed from the attribute name.
                        If SUB1.IndexOf("_Attribute") > 1 Then
                            XITEM5.SetAttributeValue(SUB1.Replace("_Attribute", ""), VAL1)

                        Else
                            If XITEM6.Elements.Count = 0 Then
                                XITEM5.SetElementValue(SUB1, VAL1)
                            Else
                                ' A child that has children of its own is rebuilt and added once
                                ' per occurrence in every split. Its children go through the same
                                ' rule, with their counts taken among their own siblings and
                                ' compared with CNT.
                                XITEM7 = New XElement(XITEM6.Name, "")
                                For Each XITEM8 In XITEM6.Elements
                                    SUB2 = XITEM8.Name.ToString()

                                    If XITEM6.Elements(SUB2).Count = CNT Then
                                        VAL1 = XITEM6.Elements(SUB2)(SPOS - 1).Value
                                    Else
                                        VAL1 = XITEM8.Value
                                    End If
                                    If SUB2.IndexOf("_Attribute") > 1 Then
                                        XITEM7.SetAttributeValue(SUB2.Replace("_Attribute", ""), VAL1)

                                    Else
                                        If XITEM8.Elements.Count = 0 Then
                                            XITEM7.SetElementValue(SUB2, VAL1)
                                        Else
                                            XITEM9 = New XElement(XITEM8.Name, "")

                                            For Each XITEM10 In XITEM8.Elements
                                                SUB3 = XITEM10.Name.ToString()

                                                If XITEM8.Elements(SUB3).Count = CNT Then
                                                    VAL1 = XITEM8.Elements(SUB3)(SPOS - 1).Value
                                                Else
                                                    VAL1 = XITEM10.Value
                                                End If
                                                If SUB3.IndexOf("_Attribute") > 1 Then
                                                    XITEM9.SetAttributeValue(SUB3.Replace("_Attribute", ""), VAL1)

                                                Else
                                                    If XITEM10.Elements.Count = 0 Then
                                                        XITEM9.SetElementValue(SUB3, VAL1)
                                                    Else
                                                        XITEM11 = New XElement(XITEM10.Name, "")

                                                        For Each XITEM12 In XITEM10.Elements
                                                            SUB4 = XITEM12.Name.ToString()

                                                            If XITEM10.Elements(SUB4).Count = CNT Then
                                                                VAL1 = XITEM10.Elements(SUB4)(SPOS - 1).Value
                                                            Else
                                                                VAL1 = XITEM12.Value
                                                            End If
                                                            If SUB4.IndexOf("_Attribute") > 1 Then
                                                                XITEM11.SetAttributeValue(SUB4.Replace("_Attribute", ""), VAL1)

                                                            Else
                                                                ' At this deepest level only leaves and _Attribute
                                                                ' children are copied. A child that still has
                                                                ' children is not carried over.
                                                                If XITEM12.Elements.Count = 0 Then
                                                                    XITEM11.SetElementValue(SUB4, VAL1)

                                                                End If
                                                            End If
                                                        Next
                                                        XITEM9.Add(XITEM11)
                                                    End If
                                                End If
                                            Next
                                            XITEM7.Add(XITEM9)
                                        End If

                                    End If


                                Next
                                XITEM5.Add(XITEM7)
                            End If

                        End If


                    Next
                    XITEM2.Add(XITEM5)
                Next
            Next
            XRESULT.Root.Add(XITEM2)
        Next

        ' Writes to the input path with .xml replaced by _NC.xml, so parts.xml gives parts_NC.xml.
        ' The input file is not written.
        XRESULT.Save(XMLFILENAME.Replace(".xml", "_NC.xml"))

    End Sub
End Class

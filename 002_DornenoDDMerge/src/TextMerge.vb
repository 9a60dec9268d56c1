Imports System
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Shared helpers that read a binary template record, merge space-separated data records into its
''' label lines, and write pages of fixed-width labels as plain text.
''' </summary>
Public Class TextMerge
    ''' <summary>
    ''' Label grid geometry in characters and lines. LabelHeight is a comma-separated list of
    ''' per-row heights that MailMerge cycles through row by row, not a single number.
    ''' </summary>
    <Serializable()>
    Public Structure LABEL_SETUP
        Public LeftMargin As Short
        Public TopMargin As Short
        Public RightMargin As Short
        Public BottomMargin As Short
        Public LabelsAcross As Short
        Public LabelsDown As Short
        Public LabelWidth As Short
        Public LabelHeight As String
    End Structure

    ''' <summary>
    ''' One template line after MergeString is split on CRLF. MergeFields holds the names found
    ''' between Chr(171) and Chr(187), FieldsToMerge holds their count, and Position holds each
    ''' name's header column as text, or "-1" when the name is not in the header.
    ''' </summary>
    <Serializable()>
    Public Structure MERGEINFO_TYPE
        Public MergeString As String
        Public FieldsToMerge As Short
        Public MergeFields() As String
        Public Position() As String
    End Structure

    ''' <summary>
    ''' Page margins: top and bottom are counted in blank lines per page block, left and right in
    ''' spaces added around each output line.
    ''' </summary>
    <Serializable()>
    Public Structure PAGE_SETUP
        Public LeftMargin As Short
        Public TopMargin As Short
        Public RightMargin As Short
        Public BottomMargin As Short
    End Structure

    ''' <summary>
    ''' FileGet fills this record field by field from the template file, so the field order and
    ''' types define the file layout that ValidFile reads.
    ''' </summary>
    <Serializable()>
    Public Structure TEMPLATE_TYPE
        ''' <summary>
        ''' ID is read as a fixed-length string of ID_SIZE characters and compared in ValidFile with
        ''' the nine-character TEXTMERGE marker.
        ''' </summary>
        <VBFixedString(ID_SIZE), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=ID_SIZE)>
        Public ID As String
        Public VersionMajor As Short
        Public VersionMinor As Short
        Public MergeString As String
        Public DataSource As String
        Public LabelSetUp As LABEL_SETUP
        Public PageSetUp As PAGE_SETUP
        Public PrintToPrinter As Short
        ''' <summary>
        ''' Program used to open the output after a run without data; an empty value falls back to
        ''' Notepad.
        ''' </summary>
        Public OpenWith As String
        ''' <summary>
        ''' When merging, MailMerge replaces this with the fields of the data file's first line
        ''' before header positions are looked up.
        ''' </summary>
        Public Header() As String
    End Structure

    ''' <summary>
    ''' Matches the length of the TEXTMERGE marker, so the fixed-length ID can equal it exactly.
    ''' </summary>
    Const ID_SIZE As Short = 9

    ''' <summary>Checks whether an installed printer is connected to the LPT1 port.</summary>
    ''' <returns>Whether a printer on the LPT1 port is installed.</returns>
    Public Shared Function CheckLPT1Printer() As Boolean
        Dim bFound As Boolean = False

        Try
            ' Any failure while listing printers is traced and reported as no printer found.
            Dim aPrinters As ArrayList = Win32_Printer.GetList()

            For Each oPrinter As Win32_Printer In aPrinters
                ' Port names are compared upper-cased, so "lpt1:" also matches, but the trailing
                ' colon must be present.
                If oPrinter.PortName.ToUpper() = "LPT1:" Then
                    bFound = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            WriteTrace(ex)
        End Try

        Return bFound
    End Function

    ''' <summary>
    ''' Entry point for a file merge. The template must load with the TEXTMERGE ID and the data file
    ''' must exist; otherwise it returns False without writing output.
    ''' </summary>
    Public Shared Function OpenTemplateToMerge(ByVal sTemplateFile As String, ByVal sMergeData As String, ByVal sOutputFile As String) As Boolean
        Dim ttTemplateStruct As TEMPLATE_TYPE
        Dim bSuccess As Boolean = False
        Try
            ' And evaluates both operands, so ValidFile runs and fills the structure even when the
            ' data file is missing.
            If ValidFile(sTemplateFile, ttTemplateStruct) And System.IO.File.Exists(sMergeData) Then
                ' The data path passed in overrides any DataSource stored in the template.
                ttTemplateStruct.DataSource = sMergeData
                ' A non-empty output path puts MailMerge into merge mode.
                bSuccess = MailMerge(ttTemplateStruct, sOutputFile)
            End If
        Catch ex As Exception
            WriteTrace(ex)
        End Try
        OpenTemplateToMerge = bSuccess
    End Function

    ''' <summary>
    ''' Reads up to iRecords lines, one record per line, and returns them with their count in
    ''' iNoOfRead. At end of file it returns Nothing and a count of 0.
    ''' </summary>
    Private Shared Function ReadRecords(sr As StreamReader, iRecords As Integer, ByRef iNoOfRead As Integer) As String()
        Dim sRecords() As String = Nothing
        Dim sCurrentRecord As String = String.Empty
        Dim i As Integer = 0
        ReadRecords = Nothing
        Try
            ' Starting at -1 lets the variable act as the last filled index during the loop; the
            ' final increment turns it into a count. For example, two lines read with iRecords 3
            ' fill indices 0 and 1 and give a count of 2.
            iNoOfRead = -1
            For i = 0 To iRecords - 1
                sCurrentRecord = sr.ReadLine
                If sCurrentRecord Is Nothing Then
                    Exit For
                End If
                iNoOfRead = iNoOfRead + 1
                ReDim Preserve sRecords(iNoOfRead)
                sRecords(iNoOfRead) = sCurrentRecord
            Next
            iNoOfRead = iNoOfRead + 1
            ReadRecords = sRecords
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function
    ''' <summary>
    ''' Writes label pages: each outer pass is one page, each inner pass is one row of labels, and
    ''' each row holds up to LabelsAcross records from the data file. Returns True only when the
    ''' whole run completes; otherwise it traces the error, closes the streams and returns False.
    ''' </summary>
    Private Shared Function MailMerge(ttTemplateStruct As TEMPLATE_TYPE, Optional ByVal sOutputFile As String = "", Optional ByVal NoOfPrint As Integer = 0) As Boolean
        Dim arrMergeInfo() As MERGEINFO_TYPE
        Dim iPos As Integer
        Dim i As Integer
        Dim j As Integer
        Dim bMerge As Boolean
        Dim Data() As String
        Dim srData As StreamReader = Nothing
        Dim swOutput As StreamWriter = Nothing
        Dim iNoOfBlock As Integer = 0
        Dim sOutputLine As String
        Dim NoOfLabelsDown As String()
        Try
            ' An empty output path writes to LPT1 without a data file. Any other path opens the
            ' data source and enables merging.
            If sOutputFile.Length = 0 Then
                sOutputFile = "LPT1"
            Else
                Dim dataSource As String = ttTemplateStruct.DataSource
                bMerge = True
                If System.IO.File.Exists(dataSource) Then
                    srData = System.IO.File.OpenText(ttTemplateStruct.DataSource)
                Else
                    Throw New System.Exception("File does not exist: " & dataSource)
                End If
            End If

            swOutput = System.IO.File.CreateText(sOutputFile)

            If bMerge Then
                ' The first data line is the header. Its space-separated names give each field's
                ' column index in the records that follow.
                Dim line As String = srData.ReadLine
                If line IsNot Nothing Then
                    ttTemplateStruct.Header = Split(line)
                Else
                    Throw New System.Exception("File " & ttTemplateStruct.DataSource & " is empty.")
                End If
            End If

            ' Header positions are resolved only when merging, since only then does a header
            ' exist.
            arrMergeInfo = GetMergeInfo(ttTemplateStruct, bMerge)

            If arrMergeInfo Is Nothing Then
                Throw New System.Exception("Merge info is empty.")
            End If

            If bMerge Then
                iNoOfBlock = 0
                ' If this first read returns 0 records (the data file holds only a header), the
                ' page loop is skipped and the output file stays empty.
                Data = ReadRecords(srData, ttTemplateStruct.LabelSetUp.LabelsAcross, iNoOfBlock)
            Else
                iNoOfBlock = 1
                NoOfPrint = 0
            End If

            ' Each height h prints h+1 lines, because the line loop runs from 0 To h. With "5,6",
            ' rows alternate between 6 and 7 lines.
            NoOfLabelsDown = ttTemplateStruct.LabelSetUp.LabelHeight.Split(",")

            ' Pages continue while the last read returned records. A row holding fewer than
            ' LabelsAcross records sets iNoOfBlock to -1 and ends the run after that page's bottom
            ' margin.
            While iNoOfBlock > 0
                PrintBlankLines(swOutput, ttTemplateStruct.PageSetUp.TopMargin)

                For j = 0 To ttTemplateStruct.LabelSetUp.LabelsDown - 1
                    PrintBlankLines(swOutput, ttTemplateStruct.LabelSetUp.TopMargin)

                    ' iPos is never reset per page, so heights cycle across the whole output.
                    ' After the last entry it wraps through -1 and the increment back to 0; with
                    ' three heights, 2 becomes 0.
                    Dim labelHeight As Integer = Integer.Parse(NoOfLabelsDown(iPos))
                    If iPos = NoOfLabelsDown.Length - 1 Then
                        iPos = -1
                    End If
                    iPos += 1

                    ' Template line iMergeIndex fills line iMergeIndex of every label in the row.
                    For iMergeIndex = 0 To labelHeight
                        sOutputLine = ""
                        For iRecIndex = 0 To ttTemplateStruct.LabelSetUp.LabelsAcross - 1
                            Dim sRecord As String = ""
                            ' Slots past the records read for this row, and label lines past the
                            ' template's line count, stay empty but are still padded so the
                            ' columns stay aligned.
                            If iMergeIndex < arrMergeInfo.Length And iRecIndex < iNoOfBlock Then
                                sRecord = arrMergeInfo(iMergeIndex).MergeString
                                If bMerge Then
                                    ' Records are split on spaces, the same way as the header, so
                                    ' header column n names field n of each record.
                                    Dim sData() As String = Split(Data(iRecIndex))
                                    For i = 0 To arrMergeInfo(iMergeIndex).FieldsToMerge - 1
                                        ' A position of -1 means the name was not in the header,
                                        ' so its placeholder is removed instead of filled.
                                        If Val(arrMergeInfo(iMergeIndex).Position(i)) <> -1 Then
                                            ' Encrypt hides parentheses and commas in the data
                                            ' value from Evaluate; Decrypt restores them
                                            ' afterwards.
                                            sRecord = sRecord.Replace(Chr(171) + arrMergeInfo(iMergeIndex).MergeFields(i) + Chr(187), Encrypt(sData(CInt(Val(arrMergeInfo(iMergeIndex).Position(i))))))
                                        Else
                                            sRecord = sRecord.Replace(Chr(171) + arrMergeInfo(iMergeIndex).MergeFields(i) + Chr(187), "")
                                        End If
                                    Next i
                                End If
                            End If
                            ' Evaluate applies template functions such as UPPER to the merged
                            ' line. Decrypt then restores data punctuation and backslash-escaped
                            ' characters.
                            sRecord = Decrypt(Evaluate(sRecord))
                            ' PadRight only widens, so text longer than LabelWidth is not cut and
                            ' shifts the labels to its right.
                            sRecord = sRecord.PadRight(ttTemplateStruct.LabelSetUp.LabelWidth, Chr(32))
                            ' Each label takes LeftMargin + LabelWidth + RightMargin characters.
                            ' For example, margins 2 and 1 with width 30 give 33 characters per
                            ' label.
                            sOutputLine = sOutputLine & Space(ttTemplateStruct.LabelSetUp.LeftMargin) & sRecord & Space(ttTemplateStruct.LabelSetUp.RightMargin)
                        Next

                        swOutput.WriteLine(Space(ttTemplateStruct.PageSetUp.LeftMargin) & sOutputLine & Space(ttTemplateStruct.PageSetUp.RightMargin))
                    Next
                    PrintBlankLines(swOutput, ttTemplateStruct.LabelSetUp.BottomMargin)

                    ' After a full row, the next LabelsAcross records are read; a partial row ends
                    ' the run.
                    If bMerge Then
                        If iNoOfBlock < ttTemplateStruct.LabelSetUp.LabelsAcross Then
                            iNoOfBlock = -1
                            Exit For
                        Else
                            iNoOfBlock = 0
                            Data = ReadRecords(srData, ttTemplateStruct.LabelSetUp.LabelsAcross, iNoOfBlock)
                        End If
                    Else
                        NoOfPrint += 1
                        If NoOfPrint = Val(NoOfPrint) Then
                            iNoOfBlock = -1
                        End If
                    End If
                Next
                PrintBlankLines(swOutput, ttTemplateStruct.PageSetUp.BottomMargin)
            End While

            ' Both streams are closed before the viewer starts, so the output file is complete
            ' when it opens.
            If srData IsNot Nothing Then srData.Close()
            swOutput.Close()

            srData = Nothing
            swOutput = Nothing

            ' Only the run without data opens the output, using OpenWith or Notepad with the
            ' output path as the only argument.
            If bMerge = False Then
                Dim sExec = "notepad.exe"
                If ttTemplateStruct.OpenWith.Length > 0 Then
                    sExec = ttTemplateStruct.OpenWith
                End If
                Dim pInfo As New ProcessStartInfo(sExec)
                pInfo.Arguments = sOutputFile
                Process.Start(pInfo)
            End If
            MailMerge = True
        Catch ex As Exception
            WriteTrace(ex)
            ' Closes whichever streams were opened before the failure.
            If srData IsNot Nothing Then srData.Close()
            If swOutput IsNot Nothing Then swOutput.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs the small function language in a line. The line is split on unescaped "(" and folded
    ''' from the last piece back to the first: a piece that is exactly a function name is applied to
    ''' the text after it, and otherwise the piece's last word is applied. For example, "Name:
    ''' UPPER(ab) x" splits into "Name: UPPER" and "ab) x", which EvalExpression turns into "Name:
    ''' AB x". Text without "(" and any failure return the input unchanged.
    ''' </summary>
    Public Shared Function Evaluate(sExpression As String) As String
        Dim sFuncArray() As String
        Dim cResult As String
        Dim i As Integer
        Try
            sFuncArray = DelimSplit(sExpression, "(")
            If UBound(sFuncArray) > 0 Then
                cResult = sFuncArray(UBound(sFuncArray))
                For i = UBound(sFuncArray) - 1 To 0 Step -1
                    If IsFunction(sFuncArray(i)) Then
                        cResult = BuildResult(sFuncArray(i), cResult)
                    Else
                        cResult = EvalExpression(sFuncArray(i), cResult)
                    End If
                Next i
                Evaluate = cResult
            Else
                Evaluate = sExpression
            End If
        Catch ex As Exception
            WriteTrace(ex)
            Evaluate = sExpression
        End Try
    End Function
    ''' <summary>
    ''' Handles a piece where literal text comes before the function name. The word after the last
    ''' space is applied to cResult, and the text before that space is kept. A piece with no space
    ''' returns an empty string.
    ''' </summary>
    Private Shared Function EvalExpression(cFuncName As String, cResult As String) As String
        Dim iPos As Integer
        EvalExpression = String.Empty
        Try
            iPos = InStrRev(cFuncName, " ")
            If iPos > 0 Then
                cResult = BuildResult(Mid(cFuncName, iPos + 1), cResult)
                EvalExpression = Mid(cFuncName, 1, iPos - 1) & " " & cResult
            End If
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function
    ''' <summary>
    ''' Applies one function to the text before the first unescaped ")" in cResult, split on
    ''' unescaped commas, then appends the rest after that ")". For example, with "LEFT" and
    ''' "abc,2))", the result is "ab)". An unknown name or a wrong argument count still consumes the
    ''' arguments and gives an empty result, so literal parentheses in template text need a
    ''' backslash. With no ")", cResult is returned unchanged.
    ''' </summary>
    Private Shared Function BuildResult(cFuncName As String, cResult As String) As String
        Dim iPos As Integer
        Dim cArgArray() As String = Nothing
        Dim cArg As String = String.Empty
        Dim cFuncResult As String = String.Empty
        BuildResult = cResult
        Try
            iPos = DelimInStr(cResult, ")")
            If iPos > 0 Then
                cArgArray = DelimSplit(Mid(cResult, 1, iPos - 1), ",")
                ' DelimSplit has already turned escaped commas into plain ones; escaped closing
                ' parentheses are restored here, for the first argument only.
                cArgArray(0) = Replace(cArgArray(0), "\)", ")")
                Select Case Trim(UCase(cFuncName))
                    Case "UPPER"
                        If UBound(cArgArray) = 0 Then
                            cFuncResult = cArgArray(0).ToUpper
                        End If
                    Case "LOWER"
                        If UBound(cArgArray) = 0 Then
                            cFuncResult = cArgArray(0).ToLower
                        End If
                    Case "LEFT"
                        If UBound(cArgArray) = 1 Then
                            ' Numeric arguments arrive as strings and rely on implicit conversion.
                            ' A non-number throws, and the catch path keeps cResult unchanged.
                            cFuncResult = Left(cArgArray(0), cArgArray(1))
                        End If
                    Case "RIGHT"
                        If UBound(cArgArray) = 1 Then
                            cFuncResult = Right(cArgArray(0), cArgArray(1))
                        End If
                    Case "SUBSTR"
                        If UBound(cArgArray) = 2 Then
                            ' Start and end are 1-based and inclusive, so SUBSTR(abcdef,2,4) takes
                            ' 3 characters from position 2, giving "bcd". With only two arguments,
                            ' the text runs from start to the end.
                            cFuncResult = Mid(cArgArray(0), cArgArray(1), cArgArray(2) - cArgArray(1) + 1)
                        ElseIf UBound(cArgArray) = 1 Then
                            cFuncResult = Mid(cArgArray(0), cArgArray(1))
                        End If
                    Case "PADR"
                        If UBound(cArgArray) = 1 Then
                            cFuncResult = cArgArray(0).PadRight(cArgArray(1), Chr(32))
                        End If
                End Select
                BuildResult = cFuncResult & Mid(cResult, iPos + 1)
            End If
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function
    ''' <summary>
    ''' True only when the trimmed text, ignoring case, is exactly one of the six supported names. A
    ''' prefix such as "Name: UPPER" gives False, which sends Evaluate to EvalExpression.
    ''' </summary>
    Private Shared Function IsFunction(sFuncName As String) As Boolean
        Dim sFuncList() As String
        Dim i As Integer
        Try
            IsFunction = False
            sFuncName = sFuncName.ToUpper().Trim()
            sFuncList = "UPPER,LOWER,LEFT,RIGHT,PADR,SUBSTR".Split(",")
            For i = 0 To UBound(sFuncList)
                If sFuncName = sFuncList(i) Then
                    IsFunction = True
                End If
            Next
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function
    ''' <summary>
    ''' Splits on cDelim but joins a piece ending in a backslash to the next one, dropping the
    ''' backslash and keeping the delimiter. For example, "a\(b(c" split on "(" gives "a(b" and "c".
    ''' </summary>
    Private Shared Function DelimSplit(cString As String, cDelim As String) As String()
        Dim i As Integer
        Dim iArrayIndex As Integer
        Dim sString As String
        Dim cAppString As String
        Dim cArray() As String
        Dim cDelimArray() As String = Nothing
        DelimSplit = Nothing
        Try
            iArrayIndex = 0
            cAppString = ""
            cArray = cString.Split(cDelim)
            ReDim cDelimArray(0)
            For i = 0 To cArray.Length - 1
                sString = Right(cArray(i), 1)
                If sString = "\" Then
                    cAppString = cAppString & Left(cArray(i), Len(cArray(i)) - 1) & cDelim
                Else
                    cAppString = cAppString & cArray(i)
                    ReDim Preserve cDelimArray(iArrayIndex)
                    cDelimArray(iArrayIndex) = cAppString
                    iArrayIndex += 1
                    cAppString = ""
                End If
            Next

            DelimSplit = cDelimArray
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first cSearchStr that is not preceded by a backslash, or
    ''' 0. In "a\)b)", the ")" at 3 is skipped and 5 is returned.
    ''' </summary>
    Private Shared Function DelimInStr(cString As String, cSearchStr As String) As Integer
        Dim iPos As Integer = 0
        Dim bFound As Boolean = False
        Try
            iPos = InStr(cString, cSearchStr)
            While bFound = False And iPos > 0
                If iPos > 1 AndAlso Mid(cString, iPos - 1, 1) = "\" Then
                    iPos = InStr(iPos + 1, cString, cSearchStr)
                Else
                    bFound = True
                End If
            End While

            DelimInStr = iPos
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps "(", "," and ")" in merged data to Chr(1), Chr(2) and Chr(3), so Evaluate does not
    ''' treat them as syntax. A Nothing input is traced and returns an empty string.
    ''' </summary>
    Public Shared Function Encrypt(ByVal sString As String) As String
        Dim sMarker As String = String.Empty

        Try
            sMarker = sString.Replace("(", Chr(1))
            sMarker = sMarker.Replace(",", Chr(2))
            sMarker = sMarker.Replace(")", Chr(3))
        Catch ex As Exception
            WriteTrace(ex)
        End Try

        Encrypt = sMarker
    End Function


    ''' <summary>
    ''' Backslash escapes are removed before the control characters are mapped back. Because of this
    ''' order, a data value containing "\(" keeps its backslash.
    ''' </summary>
    Public Shared Function Decrypt(ByVal sString As String) As String
        Dim sMarker As String = String.Empty

        Try
            sMarker = sString.Replace("\(", "(")
            sMarker = sMarker.Replace("\,", ",")
            sMarker = sMarker.Replace("\)", ")")
            sMarker = sMarker.Replace(Chr(1), "(")
            sMarker = sMarker.Replace(Chr(2), ",")
            sMarker = sMarker.Replace(Chr(3), ")")
        Catch ex As Exception
            WriteTrace(ex)
        End Try

        Decrypt = sMarker
    End Function
    ''' <summary>
    ''' A zero or negative count writes nothing.
    ''' </summary>
    Private Shared Sub PrintBlankLines(sw As StreamWriter, iLines As Integer)
        Dim i As Integer
        For i = 0 To iLines - 1
            sw.WriteLine()
        Next i
    End Sub

    ''' <summary>
    ''' Splits MergeString on CRLF into one entry per label line and lists each line's fields. When
    ''' CheckPositions is set, it also finds each field's header column. An empty or Nothing
    ''' MergeString yields Nothing, which MailMerge reports as an error.
    ''' </summary>
    Private Shared Function GetMergeInfo(ByRef Template_info As TEMPLATE_TYPE, CheckPositions As Boolean) As MERGEINFO_TYPE()
        Dim sBuffer As String
        Dim i As Integer
        Dim SearchIndex As Long
        Dim iFields As Integer
        Dim MergeInfo() As MERGEINFO_TYPE = Nothing
        Try
            sBuffer = Template_info.MergeString
            i = -1
            Do While sBuffer <> ""
                SearchIndex = InStr(sBuffer, vbCrLf)
                i = i + 1
                ReDim Preserve MergeInfo(i)
                If SearchIndex > 0 Then
                    MergeInfo(i).MergeString = Mid(sBuffer, 1, SearchIndex - 1)
                    ' Skips both CRLF characters. A trailing CRLF leaves an empty buffer, so it
                    ' adds no extra entry.
                    sBuffer = Mid(sBuffer, SearchIndex + 2)
                Else
                    MergeInfo(i).MergeString = sBuffer
                    sBuffer = ""
                End If
                iFields = 0
                MergeInfo(i).MergeFields = ExtractFields(MergeInfo(i).MergeString, iFields)
                MergeInfo(i).FieldsToMerge = iFields
                ' Lines without fields keep Position as Nothing; MailMerge never reads it for them
                ' because FieldsToMerge is 0.
                If iFields <> 0 And CheckPositions Then
                    MergeInfo(i).Position = PositionsInHeader(MergeInfo(i).MergeFields, Template_info)
                End If
            Loop
        Catch ex As Exception
            WriteTrace(ex)
        End Try
        GetMergeInfo = MergeInfo
    End Function
    ''' <summary>
    ''' Returns, for each field name, the index of the first header entry equal to it ignoring case,
    ''' as a string, or "-1". Fields Name and Zip against the header "Zip Name City" give "1" and
    ''' "0".
    ''' </summary>
    Private Shared Function PositionsInHeader(ByVal MergeField() As String, ByRef Template_info As TEMPLATE_TYPE) As String()
        Dim i As Integer
        Dim j As Integer
        Dim sPositions As String = ""
        Dim Header() As String = Nothing
        Dim bFound As Boolean
        PositionsInHeader = Nothing
        Try
            Header = Template_info.Header
            For i = 0 To MergeField.Length - 1
                bFound = False
                For j = 0 To Header.Length - 1
                    If String.Compare(MergeField(i), Header(j), True) = 0 Then
                        sPositions = sPositions & j & ","
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then
                    sPositions = sPositions & "-1,"
                End If
            Next
            ' The list is built with a trailing comma, which is removed before splitting so there
            ' is exactly one entry per field.
            If sPositions.Length > 0 Then
                If Right(sPositions, 1) = "," Then
                    sPositions = Mid(sPositions, 1, Len(sPositions) - 1)
                End If
                PositionsInHeader = sPositions.Split(",")
            End If
        Catch ex As Exception
            WriteTrace(ex)
        End Try
    End Function
    ''' <summary>
    ''' Collects, in order, every name enclosed by Chr(171) and Chr(187), and returns the count
    ''' through iFieldCount. An opening mark without a closing one ends the scan. Repeated names are
    ''' listed again. A line without fields gives Nothing and a count of 0.
    ''' </summary>
    Private Shared Function ExtractFields(ByVal sMergeLine As String, ByRef iFieldCount As Integer) As String()
        Dim MergeFields() As String = Nothing
        Dim sBuffer As String = String.Empty
        Dim iStartPos As Integer
        Dim iEndpos As Integer
        Dim iFieldIndex As Integer
        Dim sMergeField As String = String.Empty
        Try
            sBuffer = sMergeLine
            iFieldIndex = -1
            Do While sBuffer <> ""
                iStartPos = InStr(sBuffer, Chr(171))
                If iStartPos > 0 Then
                    sBuffer = Mid(sBuffer, iStartPos + 1)
                    iEndpos = InStr(sBuffer, Chr(187))
                    If iEndpos > 0 Then
                        iFieldIndex = iFieldIndex + 1
                        sMergeField = Mid(sBuffer, 1, iEndpos - 1)
                        sBuffer = Mid(sBuffer, iEndpos + 1)
                        ReDim Preserve MergeFields(iFieldIndex)
                        MergeFields(iFieldIndex) = sMergeField
                    Else
                        sBuffer = ""
                    End If
                Else
                    sBuffer = ""
                End If
            Loop
            iFieldCount = iFieldIndex + 1
        Catch ex As Exception
            WriteTrace(ex)
        End Try
        ExtractFields = MergeFields
    End Function
    ''' <summary>
    ''' Reads a TEMPLATE_TYPE record from the start of the file with FileGet and accepts it only if
    ''' its ID reads TEXTMERGE. A read error returns False; the structure may still be partly
    ''' filled.
    ''' </summary>
    Private Shared Function ValidFile(ByVal FileName As String, ByRef TemplateStruct As TEMPLATE_TYPE) As Boolean
        Dim iFile As Integer
        Try
            ' The file number from FreeFile must be closed on both the success path and the error
            ' path.
            iFile = FreeFile()

            FileOpen(iFile, FileName, OpenMode.Binary, OpenAccess.Read)
            FileGet(iFile, TemplateStruct)

            ValidFile = True

            If TemplateStruct.ID <> "TEXTMERGE" Then
                ValidFile = False
            End If
            FileClose(iFile)

        Catch ex As Exception
            WriteTrace(ex)

            Try
                FileClose(iFile)
            Catch
            End Try
        End Try
    End Function

End Class

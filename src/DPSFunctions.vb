' Turns DPS retrieval responses into saved output: XML pages merged into one document, XML files
' with a stylesheet link, or flattened spreadsheet rows written as CSV or Excel workbooks.
' ProcessDPS reads each page's header to learn whether more data follows. AppendToXMLObj then
' folds each page into one document by summing or choosing header counts and appending the data
' records. The SaveXXXFileA pairs come in two forms: one creates a new file named through
' DPSNextFileNameA, and the other appends a later page to that file, carrying the running row
' count in NoL. For CSV and XLS, GetDataForSS maps each record type's elements to fixed columns,
' using prefixes that BuildNSM numbers in the order the namespaces appear in the document. The
' module fields are shared state, and they must be assigned before the routines that use them run.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Messaging
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Module DPSFunctions

    ''' <summary>
    ''' Owner form whose window handle OpenFile passes to ShellExecute, so it must be set before
    ''' OpenFile is called.
    ''' </summary>
    Public PRMenu As Form
    Public TestMode As Boolean
    ''' <summary>
    ''' Date pattern used only for CSV output; it is written in the same upper-case style as
    ''' "YYYY-MM-DD" because the GetText helpers lower only Y and D, so "DD/MM/YYYY" becomes
    ''' "dd/MM/yyyy" and MM keeps meaning months.
    ''' </summary>
    Public CSVDateFormat As String

    ''' <summary>
    ''' DPSNextFileNameA is invoked by the save routines with folder, type, reference and extension,
    ''' and its result becomes the new file path; MoveDPS is invoked with the type just before
    ''' SaveXMLFile writes. Being module fields, they must be assigned before those routines run.
    ''' </summary>
    Public DPSNextFileName As DPSNextFileName
    Public DPSNextFileNameA As DPSNextFileNameA
    Public MoveDPS As MoveDPS
    Public MoveDPSA As MoveDPSA


#Region "Reading in & out of the DPS"

    ''' <summary>
    ''' Removes namespace declarations and element prefixes so that plain unprefixed XPath works
    ''' afterwards, e.g. &lt;ns0:DPSdata xmlns:ns0="urn:a"&gt; becomes &lt;DPSdata&gt;. Only element
    ''' names lose their prefixes; a prefixed attribute would keep a prefix whose declaration is
    ''' gone, and LoadXml would then reject the text.
    ''' </summary>
    Private Function stripDocumentNamespace(ByVal xml As String) As String
        Dim strippedXml As String = System.Text.RegularExpressions.Regex.Replace(xml, " xmlns:[^=]*=""[^""]*""", "")
        strippedXml = System.Text.RegularExpressions.Regex.Replace(strippedXml, " xmlns=""[^""=]*""", "")
        ' Opening tags and closing tags need separate patterns, because the opening pattern cannot
        ' get past the "/" that follows "<" in a closing tag.
        strippedXml = System.Text.RegularExpressions.Regex.Replace(strippedXml, "<[^/ ="">]*:", "<")
        strippedXml = System.Text.RegularExpressions.Regex.Replace(strippedXml, "</[^/ ="">]*:", "</")

        Return strippedXml
    End Function

    ''' <summary>
    ''' Writes a raw string to a file named from the current time and the index i, replacing any
    ''' file of the same name; the folder must already exist or the StreamWriter constructor throws.
    ''' </summary>
    Private Sub SaveXML(ByVal S As String, ByVal i As Integer)
        Dim F As String = "d:\N\AR\" & Format(Now, "hhMMss") & " " & i & ".xml"
        Dim FSO As New StreamWriter(F, False)
        FSO.Write(S)
        FSO.Close()
    End Sub

    ''' <summary>
    ''' Builds the combined multi-page document in DObj, which is ByRef so that the first call can
    ''' create the caller's document. Later calls merge one more page into it. When Pth is not empty
    ''' the running result is saved after every page.
    ''' </summary>
    Public Sub AppendToXMLObj(ByRef DObj As XmlDocument, ByVal xml As String, ByVal Pth As String)
        ' First page: the page itself, unwrapped from any response element, becomes the
        ' accumulated document as it is.
        If DObj Is Nothing Then
            DObj = New XmlDocument

            DObj.LoadXml(xml)
            DObj = RemoveResponse(DObj)
            If Pth <> "" Then
                DObj.Save(Pth)
            End If
        Else
            Dim SObj As New XmlDocument
            SObj.LoadXml(xml)
            SObj = RemoveResponse(SObj)
            ' Each document gets its own prefix map because BuildNSM numbers default namespaces
            ' per document; the "ns0" paths in the merge routines rely on both documents declaring
            ' DPSdata's namespace first.
            Dim SM As XmlNamespaceManager = BuildNSM(SObj)
            Dim DM As XmlNamespaceManager = BuildNSM(DObj)

            MergeHeaders(DObj, DM, SObj, SM)
            MergeData(DObj, DM, SObj, SM)
            If Pth <> "" Then
                DObj.Save(Pth)
            End If
        End If

    End Sub

    ''' <summary>
    ''' If the document's element is a DPSretrieveResponse, returns a new document whose root is a
    ''' deep copy of that element's first child; otherwise returns the same document unchanged. The
    ''' caller must use the return value, since Obj itself is never replaced.
    ''' </summary>
    Private Function RemoveResponse(ByRef Obj As XmlDocument) As XmlDocument
        Dim I As Integer
        Dim N As XmlNode = Nothing

        For I = 0 To Obj.ChildNodes.Count - 1
            If Obj.ChildNodes(I).NodeType = XmlNodeType.Element AndAlso Obj.ChildNodes(I).Name = "DPSretrieveResponse" Then
                N = Obj.ChildNodes(I)
            End If
        Next I

        If N Is Nothing Then
            Return Obj
        Else
            Dim XObj As New XmlDocument
            ' The first child is expected to be the DPSdata element; LoadXml drops insignificant
            ' whitespace by default, so indentation text does not come first.
            Dim XN As XmlNode = XObj.ImportNode(N.FirstChild, True)
            XObj.AppendChild(XN)
            Return XObj
        End If
    End Function

    ''' <summary>
    ''' Combines two page headers into the destination: Got keeps the smaller value, NItems and
    ''' NItemsReturned are added, and HighWaterMark keeps the larger value. For example, destination
    ''' Got 5, NItems 100, HWM 200 and source Got 3, NItems 50, HWM 250 give Got 3, NItems 150, HWM
    ''' 250.
    ''' </summary>
    Private Sub MergeHeaders(ByRef DObj As XmlDocument, ByVal DM As XmlNamespaceManager, ByVal SObj As XmlDocument, ByVal SM As XmlNamespaceManager)
        Try
            ' Relies on BuildNSM having mapped DPSdata's default namespace to ns0, i.e. it is the
            ' first namespace declared in each document.
            Dim hPath As String = "ns0:DPSdata/ns0:DPSheader"
            Dim SN As XmlNode = GetNode(SObj, hPath, SM)
            Dim DN As XmlNode = GetNode(DObj, hPath, DM)
            Dim S As Long
            Dim D As Long

            ' Val turns missing digits or non-numeric text into 0, so an empty Got in the source
            ' would lower the destination to 0.
            S = Val(SN.SelectSingleNode("ns0:Got", SM).InnerText)
            D = Val(DN.SelectSingleNode("ns0:Got", DM).InnerText)
            If S < D Then
                DN.SelectSingleNode("ns0:Got", DM).InnerText = S
            End If

            S = Val(SN.SelectSingleNode("ns0:NItems", SM).InnerText)
            D = Val(DN.SelectSingleNode("ns0:NItems", DM).InnerText)
            ' The Long sum is converted to text implicitly on assignment.
            DN.SelectSingleNode("ns0:NItems", DM).InnerText = S + D

            S = Val(SN.SelectSingleNode("ns0:HighWaterMark", SM).InnerText)
            D = Val(DN.SelectSingleNode("ns0:HighWaterMark", DM).InnerText)
            If S > D Then
                DN.SelectSingleNode("ns0:HighWaterMark", DM).InnerText = S
            End If

            S = Val(SN.SelectSingleNode("ns0:NItemsReturned", SM).InnerText)
            D = Val(DN.SelectSingleNode("ns0:NItemsReturned", DM).InnerText)
            DN.SelectSingleNode("ns0:NItemsReturned", DM).InnerText = S + D
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends deep copies of every child of the source DPSdata, except its DPSheader, to the end
    ''' of the destination DPSdata. Page order is kept because each page's records follow those
    ''' already present.
    ''' </summary>
    Private Sub MergeData(ByRef DObj As XmlDocument, ByVal DM As XmlNamespaceManager, ByVal SObj As XmlDocument, ByVal SM As XmlNamespaceManager)
        Try
            Dim hPath As String = "ns0:DPSdata"
            Dim SN As XmlNode = GetNode(SObj, hPath, SM)
            Dim DN As XmlNode = GetNode(DObj, hPath, DM)
            Dim I As Long

            For I = 0 To SN.ChildNodes.Count - 1
                ' The header is skipped because MergeHeaders has already folded its counts into
                ' the destination's single header.
                If SN.ChildNodes(I).LocalName <> "DPSheader" Then
                    Dim XN As XmlNode = DObj.ImportNode(SN.ChildNodes(I), True)
                    DN.AppendChild(XN)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the whole source DPSdata, header included, under the destination's DPSbatch root.
    ''' This matches the layout that the MP branch of SaveXMLFileA creates, so each saved page stays
    ''' a separate DPSdata block.
    ''' </summary>
    Private Sub MergeData2(ByRef DObj As XmlDocument, ByVal DM As XmlNamespaceManager, ByVal SObj As XmlDocument, ByVal SM As XmlNamespaceManager)
        Try
            Dim DPath As String = "DPSbatch"
            Dim SPath As String = "ns0:DPSdata"
            Dim SN As XmlNode = GetNode(SObj, SPath, SM)
            ' DPSbatch is created without a namespace, so it is selected with an unprefixed path;
            ' if the target file has a different root, DN is Nothing and the append fails into the
            ' message box.
            Dim DN As XmlNode = GetNode(DObj, DPath, DM)
            Dim XN As XmlNode = DObj.ImportNode(SN, True)

            DN.AppendChild(XN)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Function GetNode(ByVal xObj As XmlDocument, ByVal xPath As String, ByVal XNSM As XmlNamespaceManager) As XmlNode
        Return xObj.SelectSingleNode(xPath, XNSM)
    End Function

    Private Function GetNodes(ByVal xObj As XmlDocument, ByVal xPath As String, ByVal XNSM As XmlNamespaceManager) As XmlNodeList
        Return xObj.SelectNodes(xPath, XNSM)
    End Function

    ''' <summary>
    ''' Builds a prefix map from every xmlns declaration found by a regex over the serialized
    ''' document. Prefixed declarations keep their own prefix, e.g. xmlns:gen stays "gen". Default
    ''' declarations get generated prefixes ns0, ns1 and so on in order of first appearance, e.g. a
    ''' root xmlns="urn:a" and then a child xmlns="urn:b" give ns0 = urn:a and ns1 = urn:b.
    ''' </summary>
    Private Function BuildNSM(ByVal xObj As XmlDocument) As XmlNamespaceManager
        Dim I As Long
        Dim M As MatchCollection
        Dim NSM As New XmlNamespaceManager(xObj.NameTable)
        Dim NSC As Long = 0

        ' Each match is one declaration such as xmlns:gen="urn:c" or xmlns="urn:a".
        M = Regex.Matches(xObj.OuterXml, "(xmlns:?[^=]*=[""][^""]*[""])|(xmlns)")

        For I = 0 To M.Count - 1
            ' Strips the declaration syntax and quotes to leave the URI, e.g. xmlns:gen="urn:c"
            ' becomes urn:c.
            Dim Val As String = Regex.Replace(M(I).Value, "(xmlns:?[^=]*=[""])|(xmlns=[""])|([""])", "")
            If M(I).Value.StartsWith("xmlns:") Then
                Dim ns As String
                ' The prefix sits between the 6-character "xmlns:" and the "=": for
                ' xmlns:gen="urn:c", InStr finds "=" at 10, so Mid takes 3 characters from
                ' position 7, giving "gen".
                ns = Mid(M(I).Value, 7, InStr(M(I).Value, "=") - 7)
                ' A prefix declared more than once keeps its first URI.
                If NSM.LookupNamespace(ns) = "" Then
                    NSM.AddNamespace(ns, Val)
                    NSM.PushScope()
                End If
            Else
                ' A URI that already has a prefix is not numbered again, so repeated default
                ' declarations of the same namespace all share one nsN.
                If NSM.LookupPrefix(Val) = "" Then
                    NSM.AddNamespace("ns" & NSC, Val)
                    NSC = NSC + 1
                    ' Pushing a scope does not hide earlier additions, so every prefix added so
                    ' far stays resolvable.
                    NSM.PushScope()
                End If
            End If
        Next

        Return NSM
    End Function

    ''' <summary>
    ''' Saves a new XML file named by DPSNextFileNameA and returns its path, or "" when there is no
    ''' document. With MP set, the document's root is first wrapped in a DPSbatch element so that
    ''' later pages can be added by the FileToUse overload; the caller's document is changed by
    ''' this.
    ''' </summary>
    Public Function SaveXMLFileA(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal Ref As String, _
                                 ByVal Fldr As String, ByVal MP As Boolean) As String
        SaveXMLFileA = ""

        If Not xObj Is Nothing Then
            If MP Then
                Dim CN As XmlNode = xObj.LastChild
                Dim XN As XmlNode = xObj.CreateElement("DPSbatch")

                ' The root must be detached before the wrapper is added, because a document can
                ' hold only one root element.
                xObj.RemoveChild(CN)
                XN.AppendChild(CN)
                xObj.AppendChild(XN)
            End If

            SaveXMLFileA = DPSNextFileNameA(Fldr, Typ, Ref, "xml", "")
            xObj.Save(SaveXMLFileA)
        End If
    End Function

    ''' <summary>
    ''' Adds a later page to an XML file that an earlier call created with MP set. The file is
    ''' loaded from disk, the page's DPSdata is appended under its DPSbatch root, and the file is
    ''' written back to the same path. Returns the path, or "" when there is no document.
    ''' </summary>
    Public Function SaveXMLFileA(ByVal xObj As XmlDocument, ByVal FileToUse As String, ByVal MP As Boolean) As String
        SaveXMLFileA = ""

        If Not xObj Is Nothing Then
            SaveXMLFileA = FileToUse

            Dim DXO As New XmlDocument
            DXO.Load(SaveXMLFileA)

            Dim SM As XmlNamespaceManager = BuildNSM(xObj)
            Dim DM As XmlNamespaceManager = BuildNSM(DXO)

            ' If the file's root is not DPSbatch, MergeData2 reports the error and the file is
            ' saved back without the new page.
            MergeData2(DXO, DM, xObj, SM)
            DXO.Save(SaveXMLFileA)
        End If
    End Function

    ''' <summary>
    ''' Starts a new workbook for the first page: the header row goes in row 1 and the data from row
    ''' 2. NoL is set to the number of data rows written, so that the append overload knows where to
    ''' continue.
    ''' </summary>
    Public Function SaveXLSFileA(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal Ref As String, _
                                 ByVal Fldr As String, ByRef NoL As Long, ByVal IsErr As Boolean) As String
        Dim SSV As SSVals

        NoL = 0

        SaveXLSFileA = ""
        If Not xObj Is Nothing Then
            SaveXLSFileA = DPSNextFileNameA(Fldr, Typ, Ref, "xls", "")
            SSV = GetDataForSS(xObj, Typ, "YYYY-MM-DD", IsErr)
            ' On a new file SaveToXLS ignores NoL; the row count comes from SSV.RC just after.
            SaveToXLS(SaveXLSFileA, SSV, True, NoL)
            NoL = SSV.RC
        End If
    End Function

    ''' <summary>
    ''' Appends a later page to an existing workbook below the NoL rows already written, then adds
    ''' this page's count to NoL. For example, after a first page of 40 rows (sheet rows 2 to 41), a
    ''' 25-row page lands in rows 42 to 66 and NoL becomes 65.
    ''' </summary>
    Public Function SaveXLSFileA(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal FileToUse As String, ByRef NoL As Long, _
                                 ByVal IsErr As Boolean) As String
        Dim SSV As SSVals

        SaveXLSFileA = ""
        If Not xObj Is Nothing Then
            SaveXLSFileA = FileToUse
            SSV = GetDataForSS(xObj, Typ, "YYYY-MM-DD", IsErr)
            SaveToXLS(SaveXLSFileA, SSV, False, NoL)
            NoL += SSV.RC
        End If
    End Function

    ''' <summary>
    ''' Starts a new CSV file with a header line and sets NoL to the number of data lines. Dates use
    ''' CSVDateFormat rather than the fixed workbook format.
    ''' </summary>
    Public Function SaveCSVFileA(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal Ref As String, _
                                 ByVal Fldr As String, ByRef NoL As Long, ByVal IsErr As Boolean) As String
        Dim SSV As SSVals

        SaveCSVFileA = ""
        If Not xObj Is Nothing Then
            SaveCSVFileA = DPSNextFileNameA(Fldr, Typ, Ref, "csv", "")
            SSV = GetDataForSS(xObj, Typ, CSVDateFormat, IsErr)
            SaveToCsv(SaveCSVFileA, SSV, True)
            NoL = SSV.RC
        End If
    End Function

    ''' <summary>
    ''' Appends a later page's data lines, with no header, to an existing CSV file, and adds their
    ''' count to NoL.
    ''' </summary>
    Public Function SaveCSVFileA(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal FileToUse As String, _
                                 ByRef NoL As Long, ByVal IsErr As Boolean) As String
        Dim SSV As SSVals

        SaveCSVFileA = ""
        If Not xObj Is Nothing Then
            SaveCSVFileA = FileToUse
            SSV = GetDataForSS(xObj, Typ, CSVDateFormat, IsErr)
            SaveToCsv(SaveCSVFileA, SSV, False)
            NoL += SSV.RC
        End If
    End Function

    ''' <summary>
    ''' Saves a full DPS document to F with an xml-stylesheet instruction, after calling MoveDPS
    ''' with the type, then shows it in the XML viewer unless it is a P6 or P9 document and
    ''' OpenFileAnyWay is false. Returns F even when xObj is Nothing and nothing was written.
    ''' </summary>
    Public Function SaveXMLFile(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal PN As String, ByVal OpenFileAnyWay As Boolean, ByVal F As String) As String
        If Not xObj Is Nothing Then
            Dim XSL As String = Typ & "_dps_2007"
            Dim xPi As XmlProcessingInstruction

            ' The match uses the trimmed upper-case type, but the name is built from Typ as
            ' passed. AR, NOT and RTI use "Typ.xsl"; SL1, SL2, PGL1 and PGL2 use "Typ_dps.xsl";
            ' any other type keeps the default, e.g. P6 gives "P6_dps_2007.xsl".
            Select Case UCase(Trim(Typ))
                Case "AR", "NOT", "RTI"
                    XSL = Typ
                Case "SL1", "SL2"
                    XSL = Typ & "_dps"
                Case "PGL1", "PGL2"
                    XSL = Typ & "_dps"
            End Select

            xPi = xObj.CreateProcessingInstruction("xml-stylesheet", "type=""text/xsl"" href=""" & XSL & ".xsl""")
            ' The instruction must come after an XML declaration, which has to be the first node;
            ' with no declaration it goes in front of the root. An empty document has no
            ' ChildNodes(0), and the indexer throws.
            If xObj.ChildNodes(0).NodeType = XmlNodeType.XmlDeclaration Then
                xObj.InsertAfter(xPi, xObj.ChildNodes(0))
            Else
                xObj.InsertBefore(xPi, xObj.ChildNodes(0))
            End If

            MoveDPS(Typ)
            xObj.Save(F)
            ' The P6 and P9 comparison is case-sensitive, so a lower-case "p6" still opens the
            ' viewer.
            If OpenFileAnyWay Or (Typ <> "P6" And Typ <> "P9") Then
                VELROLIXXmlViewer.HSDXMLViewer.ShowXML(F, False)
            End If
        End If

        Return F
    End Function

    ''' <summary>
    ''' Reads one response's paging header into the ByRef outputs: MoreData says whether another
    ''' request is needed, HWM is the high-water mark to continue from, and NR is the NItems count.
    ''' The namespaces are stripped first, so plain paths from the document root apply.
    ''' </summary>
    Public Sub ProcessDPS(ByRef xml As String, ByRef MoreData As Boolean, ByRef HWM As Integer, ByRef PN As String, Byref Typ as string, ByRef NR As Long)
        Dim oXmlDoc As New XmlDocument()
        ' The stylesheet instruction is put in front of the response text, so the response must
        ' not begin with an XML declaration; a processing instruction placed ahead of a
        ' declaration makes LoadXml throw.
        oXmlDoc.LoadXml(XSL(Typ) & stripDocumentNamespace(xml))

        Dim respEl As System.Xml.XmlElement = Nothing
        Dim nsmgr As New XmlNamespaceManager(oXmlDoc.NameTable)
        Dim MDV As String
        Dim HWMV As String
        Dim NRV As String

        MDV = "ns1:MoreData"
        HWMV = "ns1:HighWaterMark"
        NRV = "ns1:Nitems"

        ' The path expects the DPSretrieveResponse wrapper; without it respEl is Nothing and the
        ' reads below throw a null reference.
        respEl = oXmlDoc.SelectSingleNode("DPSretrieveResponse/DPSdata/DPSheader")

        MDV = "MoreData"
        HWMV = "HighWaterMark"
        NRV = "NItems"

        MoreData = SToB(respEl.SelectSingleNode(MDV).InnerText)
        ' Val parses the leading number and the result is narrowed to Integer; an empty element
        ' gives 0.
        HWM = Val(respEl.SelectSingleNode(HWMV).InnerText)
        NR = Val(respEl.SelectSingleNode(NRV).InnerText)

        respEl = Nothing
        oXmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' Builds the stylesheet processing instruction for a type, e.g. "P9" gives &lt;?xml-stylesheet
    ''' type="text/xsl" href="P9.xsl"?&gt;.
    ''' </summary>
    Private ReadOnly Property XSL(ByVal Typ As String) As String
        Get
            Dim St As String
            Dim St1 As String = Typ & ".xsl"
            St = "<?xml-stylesheet type=""text/xsl"" href=""" & St1 & """?>"

            Return St
        End Get
    End Property

#End Region

#Region "Opening files etc"

    ''' <summary>
    ''' The ANSI entry point of ShellExecute; a return value above 32 means success, and 32 or less
    ''' is an error code.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
        (ByVal hwnd As Integer, ByVal lpOperation As String, _
        ByVal lpFile As String, ByVal lpParameters As String, _
        ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' Opens a file with whatever program the shell associates with it, using PRMenu as the owner
    ''' window. Known error codes are shown as messages, and anything else, success included, is
    ''' silently ignored.
    ''' </summary>
    Public Sub OpenFile(ByRef FN As String)
        Dim RV As Short

        ' The value 3 passed as the show command asks for the program's window to open maximized.
        RV = ShellExecute(PRMenu.Handle.ToInt32, "open", FN, "", "", 3)
        Select Case RV
        Case 2 'SE_ERR_FNF
            MsgBox("The specified file was not found.")
        Case 3 'SE_ERR_PNF
            MsgBox("The specified path was not found.")
        Case 5 'SE_ERR_ACCESSDENIED
            MsgBox("The operating system denied access to the specified file. ")
        Case 8 'SE_ERR_OOM
            MsgBox("There was not enough memory to complete the operation.")
        Case 26 'SE_ERR_SHARE
            MsgBox("A sharing violation occurred.")
        Case 27 'SE_ERR_ASSOCINCOMPLETE
            MsgBox("The file name association is incomplete or invalid.")
        Case 28 'SE_ERR_DDETIMEOUT
            MsgBox("The DDE transaction could not be completed because the " & _
            "request timed out.")
        Case 29 ' SE_ERR_DDEFAIL
            MsgBox("The DDE transaction failed.")
        Case 30 ' SE_ERR_DDEBUSY
            MsgBox("The DDE transaction could not be completed because other " & _
            "DDE transactions were being processed.")
        Case 31 'SE_ERR_NOASSOC
            MsgBox("There is no application associated with the given file " & _
            "name extension.")
        Case Else
        End Select
    End Sub

#End Region

#Region "Save results"
    ''' <summary>
    ''' One output row; the writers read Cells as indices 0 to HC - 1, so each filled row's array
    ''' must be at least that long.
    ''' </summary>
    Private Structure SSRows
        Dim Cells() As String
        Dim CC As Integer
    End Structure

    ''' <summary>
    ''' Column headers and rows for one spreadsheet: HC is the header count, and RC is how many
    ''' entries of Rows are filled and will be written.
    ''' </summary>
    Private Structure SSVals
        Dim Hdrs() As String
        Dim HC As Integer
        Dim Rows() As SSRows
        Dim RC As Integer
    End Structure

    ''' <summary>
    ''' Flattens the records of one DPS document into SSVals for the given type, with one fixed
    ''' header list per type. For an error document (IsErr) the result is a single row holding only
    ''' the header's Entity and ErrorMessage. Dates are formatted with DF, and elements are found
    ''' through prefixes from BuildNSM.
    ''' </summary>
    Private Function GetDataForSS(ByVal xObj As XmlDocument, ByVal Typ As String, ByVal DF As String, ByVal IsErr As Boolean) As SSVals
        Dim NSM As XmlNamespaceManager = BuildNSM(xObj)
        Dim RetVal As New SSVals

        ' An unmatched type leaves no headers and HC and RC at 0, so the CSV writer outputs only
        ' an empty header line.
        Select Case UCase(Typ)
            Case "RTI"

                RetVal.Hdrs = New String() {"FormType", "IssueDate", "SequenceNumber", "EmployerRef", "Title", "Forename", "Initials", "Surname", "DateOfBirth", "NINOProvided", "PayId", "NINOToUse", "MessageID", "MessageTypeID", "MessageTypeTitle", "MessageText", "PeriodEnding", "EmployerName", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1

                ' Error documents carry no records; a single row of blanks is filled, with Entity
                ' placed under the employer reference column and the text under ErrorMessage.
                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    ' Without a header the result keeps its headers but has RC 0 and no rows, and
                    ' the writers then write no data lines.
                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(3) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(18) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If

                ' RTINot records are read only when a second default namespace was declared,
                ' because selecting with an undeclared ns1 prefix would throw.
                If NSM.GetNamespacesInScope(XmlNamespaceScope.All).ContainsKey("ns1") Then

                    Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:RTINot", NSM)
                    ' With no matches this gives an empty array, bounds 0 to -1, and RC 0.
                    ReDim RetVal.Rows(0 To NodeL.Count - 1)
                    RetVal.RC = NodeL.Count

                    For I As Integer = 0 To NodeL.Count - 1
                        ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                        RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@FormType", "S", DF)
                        RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                        RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                        RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                        RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Ttl", "S", DF)
                        RetVal.Rows(I).Cells(5) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Fore", "S", DF)
                        RetVal.Rows(I).Cells(6) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Initials", "S", DF)
                        RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Sur", "S", DF)
                        RetVal.Rows(I).Cells(8) = ""
                        RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:NINOProvided", "S", DF)
                        RetVal.Rows(I).Cells(10) = GetText(NodeL(I), NSM, "ns1:PayId", "S", DF)
                        RetVal.Rows(I).Cells(11) = GetText(NodeL(I), NSM, "ns1:NINOToUse", "S", DF)
                        RetVal.Rows(I).Cells(12) = GetText(NodeL(I), NSM, "ns1:MessageID", "S", DF)
                        RetVal.Rows(I).Cells(13) = ""
                        RetVal.Rows(I).Cells(14) = ""
                        RetVal.Rows(I).Cells(15) = ""
                        RetVal.Rows(I).Cells(16) = ""
                        RetVal.Rows(I).Cells(17) = ""
                        RetVal.Rows(I).Cells(18) = ""
                    Next I
                End If

                ' Generic notifications are appended after any RTINot rows, so R0 is their first
                ' row index.
                Dim R0 As Integer = RetVal.RC
                ' The gen, ch and inf prefixes must be declared in the document under exactly
                ' those names; gen is checked here, while a missing ch or inf only makes GetDict
                ' return an empty dictionary, leaving those cells blank.
                If NSM.GetNamespacesInScope(XmlNamespaceScope.All).ContainsKey("gen") Then
                    Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/gen:GenericNotification", NSM)

                    ReDim Preserve RetVal.Rows(0 To RetVal.RC + NodeL.Count - 1)
                    RetVal.RC += NodeL.Count

                    For I As Integer = 0 To NodeL.Count - 1
                        ' Each dictionary maps an upper-cased DisplayName to its Value, so the
                        ' lookups below are by display text regardless of case.
                        Dim aDict As Dictionary(Of String, String) = GetDict(NodeL(I), NSM, "gen:Content/ch:Change/ch:ActionItem", "ch:DisplayName", "ch:Value")
                        Dim cDict As Dictionary(Of String, String) = GetDict(NodeL(I), NSM, "gen:Content/ch:Change/ch:InformationItem", "ch:DisplayName", "ch:Value")
                        Dim iDict As Dictionary(Of String, String) = GetDict(NodeL(I), NSM, "gen:Content/inf:Information/inf:InformationItem", "inf:DisplayName", "inf:Value")
                        Dim row As Integer = R0 + I
                        Dim FN As String
                        Dim SN As String

                        ReDim Preserve RetVal.Rows(row).Cells(RetVal.HC - 1)
                        RetVal.Rows(row).Cells(0) = GetText(NodeL(I), NSM, "@FormType", "S", DF)
                        RetVal.Rows(row).Cells(1) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                        RetVal.Rows(row).Cells(2) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                        RetVal.Rows(row).Cells(3) = GetText(NodeL(I), NSM, "gen:EmployerRef", "S", DF)
                        RetVal.Rows(row).Cells(4) = ""
                        ' Forename comes from the information items and Second Forename from the
                        ' action items; they are joined with one space only when both are present,
                        ' e.g. "Ann" and "Marie" give "Ann Marie", while "" and "Marie" give
                        ' "Marie".
                        FN = GetText(cDict, "Forename", "S", DF)
                        SN = GetText(aDict, "Second Forename", "S", DF)
                        If FN <> "" And SN <> "" Then FN &= " "
                        FN &= SN
                        RetVal.Rows(row).Cells(5) = FN
                        RetVal.Rows(row).Cells(6) = ""
                        RetVal.Rows(row).Cells(7) = GetText(cDict, "Surname", "S", DF)
                        RetVal.Rows(row).Cells(8) = GetText(aDict, "Date of Birth", "D", DF)
                        RetVal.Rows(row).Cells(9) = GetText(cDict, "NINO", "S", DF)
                        RetVal.Rows(row).Cells(10) = ""
                        RetVal.Rows(row).Cells(11) = ""
                        RetVal.Rows(row).Cells(12) = ""
                        RetVal.Rows(row).Cells(13) = GetText(NodeL(I), NSM, "gen:MessageTypeID", "S", DF)
                        RetVal.Rows(row).Cells(14) = GetText(NodeL(I), NSM, "gen:MessageTypeTitle", "S", DF)
                        RetVal.Rows(row).Cells(15) = GetText(NodeL(I), NSM, "gen:MessageText", "S", DF)
                        RetVal.Rows(row).Cells(16) = GetText(iDict, "Period Ending", "D", DF)
                        RetVal.Rows(row).Cells(17) = GetText(NodeL(I), NSM, "gen:EmployerName", "S", DF)
                        RetVal.Rows(row).Cells(18) = ""
                    Next I
                End If
            ' P9 notices: one row per CodingNoticeP9 element, with the same error-row handling but
            ' EmployerRef in column 4 and ErrorMessage in column 13.
            Case "P9"
                RetVal.Hdrs = New String() {"FormType", "IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", "EffectiveDate", "TaxCode", "Week1Month1Indicator", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1
                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(4) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(13) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                ' P9 records are taken from ns1 with no check that ns1 exists; if it is missing,
                ' SelectNodes throws and the whole call fails.
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:CodingNoticeP9", NSM)
                Dim TC As String

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@FormType", "S", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(10) = GetText(NodeL(I), NSM, "ns1:EffectiveDate", "D", DF)

                    ' The tax code cell is the TaxRegime attribute followed by the code text, e.g.
                    ' regime "R" with code "99Z" gives "R99Z"; with no regime the code stands
                    ' alone.
                    TC = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode/@TaxRegime", "S", DF)
                    RetVal.Rows(I).Cells(11) = TC & GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode", "S", DF)
                    TC = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode/@Week1Month1Indicator", "S", DF)
                    ' An "X" indicator is shown as "yes"; any other value is copied as is, and a
                    ' missing one leaves the cell blank.
                    If TC = "X" Then
                        TC = "yes"
                    End If
                    RetVal.Rows(I).Cells(12) = TC
                    RetVal.Rows(I).Cells(13) = ""
                Next I
            ' P6 and P6B notices: like P9, plus previous pay and tax as two-decimal figures, with
            ' ErrorMessage moved to column 15.
            Case "P6"
                RetVal.Hdrs = New String() {"FormType", "IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", _
                                            "EffectiveDate", "TaxCode", "Week1Month1Indicator", "TotalPreviousPay", "TotalPreviousTax", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1
                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(4) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(15) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:CodingNoticesP6P6B", NSM)
                Dim TC As String

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@FormType", "S", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(10) = GetText(NodeL(I), NSM, "ns1:EffectiveDate", "D", DF)

                    TC = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode/@TaxRegime", "S", DF)
                    RetVal.Rows(I).Cells(11) = TC & GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode", "S", DF)
                    TC = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TaxCode/@Week1Month1Indicator", "S", DF)
                    If TC = "X" Then
                        TC = "yes"
                    End If
                    RetVal.Rows(I).Cells(12) = TC
                    ' Format "C" rewrites numeric text with two decimals, e.g. "1234.5" becomes
                    ' "1234.50"; non-numeric text is kept unchanged.
                    RetVal.Rows(I).Cells(13) = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TotalPreviousPay", "C", DF)
                    RetVal.Rows(I).Cells(14) = GetText(NodeL(I), NSM, "ns1:CodingUpdate/ns1:TotalPreviousTax", "C", DF)
                    RetVal.Rows(I).Cells(15) = ""
                Next I
            ' SL1 student loan starts: there is no FormType column, so the employer reference is
            ' column 3 and ErrorMessage is column 11.
            Case "SL1"
                RetVal.Hdrs = New String() {"IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", "LoanStartDate", "PlanType", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1

                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(3) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(11) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:StudentLoanStart", NSM)

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:LoanStartDate", "D", DF)
                    RetVal.Rows(I).Cells(10) = GetText(NodeL(I), NSM, "ns1:PlanType", "S", DF)
                    RetVal.Rows(I).Cells(11) = ""
                Next I
            ' SL2 student loan ends: same layout as SL1, with StopDate in place of loan start and
            ' plan type, and ErrorMessage in column 10.
            Case "SL2"
                RetVal.Hdrs = New String() {"IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", "StopDate", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1
                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(3) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(10) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:StudentLoanEnd", NSM)

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:StopDate", "D", DF)
                    RetVal.Rows(I).Cells(10) = ""
                Next I
            ' PGL1 postgraduate loan starts: the SL1 layout without the plan type column.
            Case "PGL1"
                RetVal.Hdrs = New String() {"IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", "LoanStartDate", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1

                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(3) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(10) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:PostgraduateLoanStart", NSM)

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:LoanStartDate", "D", DF)
                    RetVal.Rows(I).Cells(10) = ""
                Next I
            ' PGL2 postgraduate loan stops: the StopDate header is filled from the LoanStopDate
            ' element.
            Case "PGL2"
                RetVal.Hdrs = New String() {"IssueDate", "SequenceNumber", "TaxYearEnd", "EmployerRef", "Title", "Forename", "Surname", "NINO", "WorksNumber", "StopDate", "ErrorMessage"}
                RetVal.HC = UBound(RetVal.Hdrs) + 1
                If IsErr Then
                    Dim XE As XmlElement = xObj.SelectSingleNode("ns0:DPSdata/ns0:DPSheader", NSM)

                    If XE Is Nothing Then Exit Select
                    ReDim RetVal.Rows(0)
                    ReDim Preserve RetVal.Rows(0).Cells(RetVal.HC - 1)
                    For J As Integer = 0 To RetVal.HC - 1
                        RetVal.Rows(0).Cells(J) = ""
                    Next

                    RetVal.Rows(0).Cells(3) = GetText(XE, NSM, "ns0:Entity", "S", DF)
                    RetVal.Rows(0).Cells(10) = GetText(XE, NSM, "ns0:ErrorMessage", "S", DF)
                    RetVal.RC = 1
                    Exit Select
                End If
                Dim NodeL As XmlNodeList = xObj.SelectNodes("ns0:DPSdata/ns1:PostgraduateLoanStop", NSM)

                ReDim RetVal.Rows(0 To NodeL.Count - 1)
                RetVal.RC = NodeL.Count

                For I As Integer = 0 To NodeL.Count - 1
                    ReDim Preserve RetVal.Rows(I).Cells(RetVal.HC - 1)
                    RetVal.Rows(I).Cells(0) = GetText(NodeL(I), NSM, "@IssueDate", "D", DF)
                    RetVal.Rows(I).Cells(1) = GetText(NodeL(I), NSM, "@SequenceNumber", "S", DF)
                    RetVal.Rows(I).Cells(2) = GetText(NodeL(I), NSM, "@TaxYearEnd", "S", DF)
                    RetVal.Rows(I).Cells(3) = GetText(NodeL(I), NSM, "ns1:EmployerRef", "S", DF)
                    RetVal.Rows(I).Cells(4) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Title", "S", DF)
                    RetVal.Rows(I).Cells(5) = GetTexts(NodeL(I), NSM, "ns1:Name/ns1:Forename", "S", DF)
                    RetVal.Rows(I).Cells(6) = GetText(NodeL(I), NSM, "ns1:Name/ns1:Surname", "S", DF)
                    RetVal.Rows(I).Cells(7) = GetText(NodeL(I), NSM, "ns1:NINO", "S", DF)
                    RetVal.Rows(I).Cells(8) = GetText(NodeL(I), NSM, "ns1:WorksNumber", "S", DF)
                    RetVal.Rows(I).Cells(9) = GetText(NodeL(I), NSM, "ns1:LoanStopDate", "D", DF)
                    RetVal.Rows(I).Cells(10) = ""
                Next I
        End Select

        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up a dictionary value by the upper-cased key and formats it by Frm: "D" for date, "C"
    ''' for two-decimal number, and anything else unchanged. A missing key or empty value gives "".
    ''' There is no error handling here, so text that CDate cannot parse throws to the caller.
    ''' </summary>
    Private Function GetText(ByVal Dict As Dictionary(Of String, String), ByVal Ky As String, ByVal Frm As String, ByVal DF As String) As Object
        Dim RetVal As String = ""
        Dim uKy As String = UCase(Ky)

        If Dict.ContainsKey(uKy) Then
            RetVal = Dict(uKy)
            If RetVal <> "" Then
                Select Case UCase(Frm)
                    Case "D" 'Date
                        ' The pattern is turned into a .NET format string by lowering only Y and
                        ' D, e.g. "YYYY-MM-DD" becomes "yyyy-MM-dd"; upper-case M stays months.
                        Dim nDF As String = DF.Replace("Y", "y").Replace("D", "d")
                        ' CDate parses using the current culture's date rules, so a date in an
                        ' unexpected order can throw or be read wrongly.
                        RetVal = Format(CDate(RetVal), nDF)
                    Case "C" 'Currency
                        If IsNumeric(RetVal) Then
                            RetVal = Format(CDec(RetVal), "0.00")
                        End If
                End Select
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Formats the values of two keys in the same way and joins them with one space, leaving out
    ''' whichever is missing or empty, e.g. "Ann" and "Marie" give "Ann Marie".
    ''' </summary>
    Private Function GetText(ByVal Dict As Dictionary(Of String, String), ByVal Ky As String, ByVal Ky2 As String, ByVal Frm As String, ByVal DF As String) As Object
        Dim RetVal As String = ""
        Dim uKy As String = UCase(Ky)
        Dim uKy2 As String = UCase(Ky2)

        If Dict.ContainsKey(uKy) Then
            RetVal = Dict(uKy)
            If RetVal <> "" Then
                Select Case UCase(Frm)
                    Case "D" 'Date
                        Dim nDF As String = DF.Replace("Y", "y").Replace("D", "d")
                        RetVal = Format(CDate(RetVal), nDF)
                    Case "C" 'Currency
                        If IsNumeric(RetVal) Then
                            RetVal = Format(CDec(RetVal), "0.00")
                        End If
                End Select
            End If
        End If
        If Dict.ContainsKey(uKy2) Then
            Dim RV2 As String

            RV2 = Dict(uKy2)
            If RV2 <> "" Then
                Select Case UCase(Frm)
                    Case "D" 'Date
                        Dim nDF As String = DF.Replace("Y", "y").Replace("D", "d")
                        RV2 = Format(CDate(RV2), nDF)
                    Case "C" 'Currency
                        If IsNumeric(RV2) Then
                            RV2 = Format(CDec(RV2), "0.00")
                        End If
                End Select
                If RetVal <> "" Then RetVal &= " "
                RetVal &= RV2
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the formatted text of the first node matched by Pth under Nd, or "" when nothing
    ''' matches. Unlike the dictionary overloads, any failure (a bad path, an undeclared prefix, a
    ''' date CDate cannot parse) also yields "" rather than an exception.
    ''' </summary>
    Private Function GetText(ByVal Nd As XmlNode, ByVal NM As XmlNamespaceManager, ByVal Pth As String, ByVal Frm As String, ByVal DF As String) As String
        Dim RetVal As String = ""

        Try
            Dim XNode As XmlNode = Nd.SelectSingleNode(Pth, NM)

            If Not XNode Is Nothing Then
                ' An attribute matched by "@Name" paths gives its value; an element gives all of
                ' its descendant text joined together.
                If XNode.NodeType = XmlNodeType.Attribute Then
                    RetVal = XNode.Value
                Else
                    RetVal = XNode.InnerText
                End If
                If RetVal <> "" Then
                    Select Case UCase(Frm)
                        Case "D" 'Date
                            Dim nDF As String = DF.Replace("Y", "y").Replace("D", "d")
                            RetVal = Format(CDate(RetVal), nDF)
                        Case "C" 'Currency
                            If IsNumeric(RetVal) Then
                                RetVal = Format(CDec(RetVal), "0.00")
                            End If
                    End Select
                End If
            End If
            GetText = RetVal
        Catch ex As Exception
            GetText = ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the formatted texts of every node matched by Pth, skipping empty ones, with single
    ''' spaces, e.g. two Fore elements "Ann" and "Marie" give "Ann Marie". Any exception yields "".
    ''' </summary>
    Private Function GetTexts(ByVal Nd As XmlNode, ByVal NM As XmlNamespaceManager, ByVal Pth As String, ByVal Frm As String, ByVal DF As String) As String
        Dim RetVal As String = ""

        Try
            Dim XNodes As XmlNodeList = Nd.SelectNodes(Pth, NM)

            For I As Integer = 0 To XNodes.Count - 1
                Dim S As String

                If XNodes(I).NodeType = XmlNodeType.Attribute Then
                    S = XNodes(I).Value
                Else
                    S = XNodes(I).InnerText
                End If
                If S <> "" Then
                    Select Case UCase(Frm)
                        Case "D" 'Date
                            Dim nDF As String = DF.Replace("Y", "y").Replace("D", "d")
                            S = Format(CDate(S), nDF)
                        Case "C" 'Currency
                            RetVal = Format(CDec(RetVal), "0.00")
                    End Select
                    If RetVal <> "" Then
                        RetVal &= " " & S
                    Else
                        RetVal = S
                    End If
                End If
            Next I

            GetTexts = RetVal
        Catch ex As Exception
            GetTexts = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a dictionary from the repeated items under Pth, using each item's K child as the
    ''' upper-cased key and its V child as the value. Items with an empty key are skipped, and a
    ''' repeated key keeps the last value. On an exception the entries gathered so far are returned.
    ''' </summary>
    Private Function GetDict(ByVal Nd As XmlNode, ByVal NM As XmlNamespaceManager, ByVal Pth As String, ByVal K As String, ByVal V As String) As Dictionary(Of String, String)
        Dim RetVal As New Dictionary(Of String, String)

        Try
            Dim XNodes As XmlNodeList = Nd.SelectNodes(Pth, NM)
            Dim S As String
            Dim T As String

            For I As Integer = 0 To XNodes.Count - 1
                S = UCase(GetText(XNodes(I), NM, K, "S", ""))
                T = GetText(XNodes(I), NM, V, "S", "")

                If S <> "" Then
                    If RetVal.ContainsKey(S) Then
                        RetVal.Remove(S)
                    End If
                    RetVal.Add(S, T)
                End If
            Next I
        Catch ex As Exception
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Writes SSVals as comma-separated lines. A new file gets the header line first and replaces
    ''' any existing file; otherwise the rows are appended with no header.
    ''' </summary>
    Private Sub SaveToCsv(ByVal FileName As String, ByVal SS As SSVals, ByVal NewFile As Boolean)
        ' The second argument is the append flag, so NewFile = False opens the existing file for
        ' appending.
        Dim SW As New StreamWriter(FileName, Not NewFile)

        If NewFile Then
            SW.WriteLine(PrepLine(SS.Hdrs, SS.HC))
        End If

        For I As Integer = 0 To SS.RC - 1
            SW.WriteLine(PrepLine(SS.Rows(I).Cells, SS.HC))
        Next I

        SW.Close()
    End Sub

    ''' <summary>
    ''' Quotes each of the first C fields and doubles any embedded quotes, e.g. He said "hi" becomes
    ''' "He said ""hi""". S must have at least C entries.
    ''' </summary>
    Private Function PrepLine(ByVal S() As String, ByVal C As Integer) As String
        Dim RetVal As String = ""

        For I As Integer = 0 To C - 1
            If I > 0 Then
                RetVal &= ","
            End If
            RetVal &= """" & Replace(S(I), """", """""") & """"
        Next I

        Return RetVal
    End Function

    ''' <summary>
    ''' Writes SSVals to the first worksheet through a hidden Excel instance. A new workbook gets
    ''' headers in row 1 and data from row 2; an existing one is opened and the data goes below its
    ''' NoL data rows. The used columns are then auto-fitted, the workbook is saved, and Excel is
    ''' closed.
    ''' </summary>
    Private Sub SaveToXLS(ByVal FileName As String, ByVal SS As SSVals, ByVal NewFile As Boolean, ByVal NoL As Long)
        Dim XApp As New Excel.Application
        Dim WBk As Excel.Workbook
        Dim WSht As Excel.Worksheet
        Dim Row As Long = 0
        Dim LetterToUse As String

        XApp.Visible = False

        If NewFile Then
            WBk = XApp.Workbooks.Add
            WSht = WBk.Worksheets(1)
            ' Row is the header row; data is written at Row + R + 1, so the first data row is 2.
            Row = 1

            For I As Integer = 0 To SS.HC - 1
                WSht.Cells(1, I + 1) = SS.Hdrs(I)
            Next I

        Else
            ' With 40 data rows already below the header, Row is 41 and the first new row lands in
            ' sheet row 42.
            Row = NoL + 1
            WBk = XApp.Workbooks.Open(FileName)
            WSht = WBk.Worksheets(1)
        End If

        For R As Integer = 0 To SS.RC - 1
            For C As Integer = 0 To SS.HC - 1
                WSht.Cells(Row + R + 1, C + 1) = SS.Rows(R).Cells(C)
            Next C
        Next R

        LetterToUse = "A"
        If SS.HC > 0 Then
            ' The column letter is taken from the last header cell's address, e.g. "$P$1" splits
            ' on "$" into "", "P" and "1", giving "P".
            LetterToUse = Split(WSht.Cells(1, SS.HC).Address, "$")(1)
        End If

        WSht.Columns("A:" & LetterToUse).EntireColumn.AutoFit()

        ' Application.Version is text such as "14.0"; Val takes its leading number. Version 12 and
        ' later get an explicit file format code, while earlier versions save with their default
        ' format.
        If (NewFile = True) And (Val(WBk.Application.Version) < 12) Then
            WBk.SaveAs(FileName)
        ElseIf NewFile Then
            WBk.SaveAs(FileName, 56)
        Else
            WBk.Save()
        End If

        ' Quitting ends the hidden Excel instance that this routine started.
        XApp.Quit()
        XApp = Nothing
    End Sub

#End Region

End Module

' Converts Excel workbook content to XML reports and imports comma-separated text data back into
' tagged sheet areas. Sheets mark their tables with tag cells: a cell starting with "/DATA" holds
' JSON and is closed by a "//DATA" cell, and "/DIM" ... "//DIM" blocks hold property and value
' pairs. CreateAIFMXML walks an XSD to place each tagged cell value in a nested tree, and
' CreateSchemaAXML builds a DeclarationReport with one Data element per tagged block.
' ImportSchemaAData groups the text lines by table and currency, finds or copies the matching
' block and writes the values, adding columns where needed. The builders share the module-level
' xmldoc and xmlnsmgr, which each build resets first; Findparentnode and Addparentnodes depend on
' that state.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

Module Custom_Conversions

    ''' <summary>
    ''' Document being built. CreateAIFMXML and CreateSchemaAXML replace it at their start, and
    ''' Findparentnode and Addparentnodes append to it. The helper functions of CreateSchemaAXML
    ''' take an xmldoc parameter that shadows this field but receive this same object.
    ''' </summary>
    Public xmldoc As Xml.XmlDocument
    ''' <summary>
    ''' XPath manager bound to xmldoc's name table, so it must be recreated together with xmldoc.
    ''' Findparentnode adds the xsi prefix to it when the root element is made.
    ''' </summary>
    Public xmlnsmgr As Xml.XmlNamespaceManager

    ''' <summary>
    ''' Loads the schema file from a Files folder beside the add-in assembly, builds the document
    ''' from two fixed sheets of the active workbook and offers to save it.
    ''' </summary>
    Public Sub CreateAIFMXML()
        Dim xlapp As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = xlapp.ActiveWorkbook

        Dim xsdfile As New Xml.XmlDocument
        ' CodeBase is a file URI ending in the assembly's file name. Replace swaps that name for
        ' the relative schema path. Replace compares case-sensitively here, so a differently cased
        ' file name leaves the URI unchanged and the Load below fails.
        Dim schemaloc As String = Replace(Reflection.Assembly.GetExecutingAssembly().CodeBase, "DorneLor Conversion Tools.DLL", "Files\AIFMD_DATMAN_V1.2.xsd")
        Dim xsduri As New Uri(schemaloc)
        ' LocalPath turns the file URI into a plain file system path that XmlDocument.Load
        ' accepts.
        Dim xsdoc As String = xsduri.LocalPath
        xsdfile.Load(xsdoc)

        ' Every schema query in the build uses the xs: prefix, so this manager has to resolve that
        ' prefix for the loaded file.
        Dim xsdnsmgr As Xml.XmlNamespaceManager = GetNSString(xsdfile)

        Dim importfile As Xml.XmlDocument
        ' The worksheet names are fixed. A workbook lacking either sheet throws at the Worksheets
        ' indexer before any XML is built.
        importfile = CreateAIFMXML(wb.Worksheets("AIFM file 24(1)"), wb.Worksheets("Technical guidance AIFM file"), xsdfile, xsdnsmgr)

        Dim savedialog As New SaveFileDialog
        With savedialog
            .Filter = "XML Files (*.xml) | *.xml"
            ' Only a literal ".xlsx" is swapped, so a book named "fund.xlsm" proposes "fund.xlsm"
            ' unchanged as the file name.
            .FileName = Replace(wb.Name, ".xlsx", ".xml")
        End With
        ' Cancelling the dialog discards the built document; nothing is written.
        If savedialog.ShowDialog() = DialogResult.OK Then
            importfile.Save(savedialog.FileName)
        End If

    End Sub

    ''' <summary>
    ''' Works in two passes. It first collects one XMLdata per tagged cell, taking name, type and
    ''' complex type from the guidance sheet. It then places each non-empty item into the shared
    ''' xmldoc by finding its declaration in the schema and letting Findparentnode and
    ''' Addparentnodes build the ancestor elements it needs.
    ''' </summary>
    Public Function CreateAIFMXML(ByVal wsdata As Excel.Worksheet, ByVal wssource As Excel.Worksheet, ByVal xsdfile As Xml.XmlDocument, ByVal xsdnsmgr As Xml.XmlNamespaceManager) As Xml.XmlDocument
        Dim datalist As New List(Of XMLdata)

        ' Resetting the shared document and manager here keeps nodes from an earlier run out of
        ' this one.
        xmldoc = New Xml.XmlDocument
        xmlnsmgr = New Xml.XmlNamespaceManager(xmldoc.NameTable)

        ' Left("//DATA", 5) is "//DAT", so closing tags are never taken for opening ones while
        ' every used cell is scanned.
        For Each rng As Excel.Range In wsdata.UsedRange
            If Left(rng.Value, 5) = "/DATA" Then
                Dim datacolstart As Long = rng.Column
                Dim datarowstart As Long = rng.Row
                Dim datarowend As Long
                datarowend = datarowstart
                ' Walks down the tag's column until a cell starts with "//DATA". The second test
                ' stops one row past the last used row, so with a UsedRange spanning rows 3 to 12
                ' and no closer, datarowend ends at 13.
                Do While Left(wsdata.Cells(datarowend, datacolstart).value, 6) <> "//DATA" And datarowend <= wsdata.UsedRange.Cells(wsdata.UsedRange.Rows.Count, 1).row
                    datarowend += 1
                Loop

                ' The JSON is taken from the first "{" onward. A tag with no brace gives InStr 0,
                ' and Mid with start 0 throws an ArgumentException.
                Dim tagjson As Tagdata = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Tagdata)(Mid(rng.Value, InStr(rng.Value, "{")))
                Dim rowcode As Long
                Dim datatype As String
                Dim cellname As String
                Dim celltype As String
                Dim datavalue As String

                ' When both JSON fields hold the same text, the codes sit in the tag row itself
                ' and each listed column holds both code and values. Otherwise every row has its
                ' own code in codecolumn and its value in datacolumn.
                If tagjson.codecolumn = tagjson.datacolumn Then
                    ' Values start two rows below the tag row and run through datarowend.
                    For datarow As Long = datarowstart + 2 To datarowend

                        ' Each ;-separated column is one field. For "3;5", cc takes 0 and 1 and
                        ' reads the codes from columns 3 and 5 of the tag row. rowcode is a Long,
                        ' so a non-numeric code cell fails the conversion.
                        For cc As Integer = 0 To UBound(Split(tagjson.codecolumn, ";"))
                            rowcode = wsdata.Cells(datarowstart, CLng(Split(tagjson.codecolumn, ";")(cc))).value
                            ' Column C of the guidance sheet gives the element name with angle
                            ' brackets stripped, so "<Name>" becomes "Name". Columns D and E give
                            ' the schema type and the enclosing complex type.
                            ' WorksheetFunction.VLookup raises an error for a code missing from
                            ' column A, which ends the whole build.
                            cellname = Replace(Replace(CStr(wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:C"), 3, False)), "<", ""), ">", "")
                            datatype = wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:D"), 4, False)
                            celltype = wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:E"), 5, False)
                            ' An empty data cell yields Nothing. VB compares Nothing equal to "",
                            ' so the filter in the placing loop drops such items.
                            datavalue = wsdata.Cells(datarow, CLng(Split(tagjson.datacolumn, ";")(cc))).value
                            Dim newdata As New XMLdata
                            With newdata
                                .name = cellname
                                .value = datavalue
                                .type = datatype
                                .complextype = celltype
                            End With
                            datalist.Add(newdata)
                        Next
                    Next
                Else
                    ' This layout reads every row from the tag row through datarowend. Rows whose
                    ' code cell is empty are skipped.
                    For datarow As Long = datarowstart To datarowend
                        If wsdata.Cells(datarow, CLng(tagjson.codecolumn)).value <> "" Then
                            rowcode = wsdata.Cells(datarow, CLng(tagjson.codecolumn)).value
                            cellname = Replace(Replace(CStr(wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:C"), 3, False)), "<", ""), ">", "")
                            datatype = wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:D"), 4, False)
                            celltype = wsdata.Application.WorksheetFunction.VLookup(rowcode, wssource.Range("A:E"), 5, False)
                            datavalue = wsdata.Cells(datarow, CLng(tagjson.datacolumn)).value
                            Dim newdata As New XMLdata
                            With newdata
                                .name = cellname
                                .value = datavalue
                                .type = datatype
                                .complextype = celltype
                            End With
                            datalist.Add(newdata)
                        End If

                    Next
                End If

            End If
        Next

        ' The declaration and comment go in before any element exists. The root is added later by
        ' Findparentnode when the first value is placed, so the declaration still precedes it.
        xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
        xmldoc.AppendChild(xmldoc.CreateComment("Created by DorneLor NL"))

        ' Items are placed in collection order. That order decides which parent instance a
        ' repeated value joins.
        For Each Node As XMLdata In datalist.FindAll(Function(x) x.value <> "")
            Dim xsdnode As Xml.XmlNode

            ' With a complex type, the element is searched only inside that named type's sequence.
            ' Without one, the first node anywhere with the same name and type is taken, which may
            ' be an attribute declaration. Names are quoted with apostrophes in the XPath, so a
            ' name containing one breaks the query. A value with no match leaves xsdnode Nothing,
            ' and reading LocalName then throws.
            If Node.complextype <> "" Then
                xsdnode = xsdfile.SelectSingleNode("//xs:complexType[@name='" & Node.complextype & "']/xs:sequence/xs:element[@name='" & Node.name & "' and @type='" & Node.type & "']", xsdnsmgr)
            Else
                xsdnode = xsdfile.SelectSingleNode("//*[@name='" & Node.name & "' and @type='" & Node.type & "']", xsdnsmgr)
            End If

            ' For an attribute, the code climbs to the enclosing element declaration and then
            ' attaches the attribute to the first output element of that name in document order,
            ' or creates one when none exists yet.
            If xsdnode.LocalName = "attribute" Then
                Dim parentelement As Xml.XmlNode = xsdnode
                Do While parentelement.LocalName <> "element"
                    parentelement = parentelement.ParentNode
                Loop
                Dim attrib As Xml.XmlAttribute = xmldoc.CreateAttribute(Node.name)
                attrib.Value = Node.value
                If xmldoc.SelectNodes("//" & parentelement.Attributes("name").Value, xmlnsmgr).Count > 0 Then
                    xmldoc.SelectSingleNode("//" & parentelement.Attributes("name").Value).Attributes.Append(attrib)
                Else
                    ' Addparentnodes creates the owning element and the missing ancestors above
                    ' it, and returns the new element.
                    Addparentnodes(parentelement, xsdfile, xsdnsmgr).Attributes.Append(attrib)
                End If

            ElseIf xsdnode.LocalName = "element" Then
                ' For an element, Findparentnode returns the output node that should hold it,
                ' creating missing ancestors on the way.
                Dim dataparent As Xml.XmlNode = Findparentnode(xsdnode, xsdfile, xsdnsmgr)
                ' A schema element without maxOccurs may occur once. If the parent already has a
                ' child of this name, a second value opens a new instance of the parent, built
                ' from the parent's own declaration, instead of adding a duplicate. Both tests run
                ' because And does not short-circuit.
                If dataparent.SelectNodes(xsdnode.Attributes("name").Value, xmlnsmgr).Count > 0 And xsdnode.Attributes("maxOccurs") Is Nothing Then
                    Addparentnodes(xsdfile.SelectSingleNode("//xs:element[@name='" & dataparent.LocalName & "']", xsdnsmgr), xsdfile, xsdnsmgr).AppendChild(xmldoc.CreateNode(Xml.XmlNodeType.Element, Node.name, Nothing)).InnerText = Node.value
                Else
                    ' Elements are created with no namespace, matching the
                    ' noNamespaceSchemaLocation set on the root.
                    dataparent.AppendChild(xmldoc.CreateNode(Xml.XmlNodeType.Element, Node.name, Nothing)).InnerText = Node.value
                End If
            End If
        Next

        Return xmldoc
    End Function

    ''' <summary>
    ''' Finds the output node that should hold an element for the schema node snode. A global
    ''' declaration maps to the root, which is created on the first call. Otherwise it climbs to the
    ''' enclosing complexType and then to the declaration that owns it. It returns the last output
    ''' instance of that owner, or asks Addparentnodes to create one. Findparentnode and
    ''' Addparentnodes call each other, one schema level up per call, until a global declaration
    ''' ends the chain.
    ''' </summary>
    Public Function Findparentnode(ByVal snode As Xml.XmlNode, ByVal xsdoc As Xml.XmlDocument, ByVal xsnsmgr As Xml.XmlNamespaceManager) As Xml.XmlNode
        Dim childnode As Xml.XmlNode = snode
        ' A parent named schema means snode is a global declaration, so its element is the
        ' document root.
        If childnode.ParentNode.LocalName = "schema" Then
            If xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Count = 0 Then
                ' Creates the root. XmlDocument allows one document element only, so a second,
                ' differently named global element would make this AppendChild throw.
                xmldoc.AppendChild(xmldoc.CreateNode(Xml.XmlNodeType.Element, childnode.Attributes("name").Value, Nothing))
                xmldoc.DocumentElement.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                ' This overload creates noNamespaceSchemaLocation in the instance namespace
                ' declared just above, next to xmlns:xsi.
                xmldoc.DocumentElement.SetAttribute("noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "AIFMD_DATMAN_V1.2.xsd")
                xmlnsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
                ' The declaration and comment come first, so LastChild is the root that was just
                ' appended.
                Return xmldoc.LastChild
            End If
            Return xmldoc.DocumentElement
        End If
        ' Climbs from the declaration to its nearest complexType ancestor.
        Do While childnode.LocalName <> "complexType"
            childnode = childnode.ParentNode
        Loop
        ' For a named type, the owner is the first xs:element in the schema whose type attribute
        ' equals that name. For an anonymous type, the enclosing xs:element owns it.
        If Not childnode.Attributes("name") Is Nothing Then
            childnode = xsdoc.SelectSingleNode("//xs:element[@type='" & childnode.Attributes("name").Value & "']", xsnsmgr)
        Else
            While childnode.LocalName <> "element"
                childnode = childnode.ParentNode
            End While
        End If
        ' The last instance in document order is reused, so values keep joining the most recent
        ' parent until the test below asks for a new one.
        If xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Count = 0 Then
            Return Addparentnodes(childnode, xsdoc, xsnsmgr)
        Else
            ' A new instance of the owner is made when its declaration has no maxOccurs and its
            ' last output instance already has a child with the owner's own name; otherwise that
            ' last instance is returned.
            If childnode.Attributes("maxOccurs") Is Nothing And xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Item(xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Count - 1).SelectNodes(childnode.Attributes("name").Value, xmlnsmgr).Count > 0 Then
                Return Addparentnodes(childnode, xsdoc, xsnsmgr)
            Else
                Return xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Item(xmldoc.SelectNodes("//" & childnode.Attributes("name").Value, xmlnsmgr).Count - 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates the output element for declaration pnode under the node Findparentnode gives for it.
    ''' Example with R &gt; G &gt; V, where V is the value: Findparentnode(V) finds G missing and
    ''' calls Addparentnodes(G); that finds R missing and reaches Addparentnodes(R), which gets the
    ''' new root. G is then appended under R and returned as V's parent.
    ''' </summary>
    Public Function Addparentnodes(ByVal pnode As Xml.XmlNode, ByVal xsdoc As Xml.XmlDocument, ByVal xsnsmgr As Xml.XmlNamespaceManager) As Xml.XmlNode
        Dim pnodenew As Xml.XmlNode = Findparentnode(pnode, xsdoc, xsnsmgr)
        ' A global declaration's element is the root that Findparentnode already made, so nothing
        ' more is appended for it.
        If pnode.ParentNode.LocalName <> "schema" Then
            pnodenew.AppendChild(xmldoc.CreateNode(Xml.XmlNodeType.Element, pnode.Attributes("name").Value, Nothing))
            Return pnodenew.LastChild
        Else
            Return pnodenew
        End If
    End Function

    ''' <summary>
    ''' Builds the DeclarationReport for the active workbook and offers to save it.
    ''' </summary>
    Public Sub CreateSchemaA()
        Dim xlapp As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = xlapp.ActiveWorkbook

        Dim exportdocument As Xml.XmlDocument
        exportdocument = CreateSchemaAXML(wb)

        Dim savedialog As New SaveFileDialog
        With savedialog
            .Filter = "XML Files (*.xml) | *.xml"
            ' Workbook.Name keeps its extension, so "report.xlsx" proposes "report.xlsx.xml".
            .FileName = wb.Name & ".xml"
        End With
        If savedialog.ShowDialog() = DialogResult.OK Then
            exportdocument.Save(savedialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Resets the shared document, then builds Administration from the General Data sheet and
    ''' Report from every visible tagged sheet.
    ''' </summary>
    Public Function CreateSchemaAXML(ByVal wb As Excel.Workbook) As Xml.XmlDocument
        xmldoc = New Xml.XmlDocument
        xmlnsmgr = New Xml.XmlNamespaceManager(xmldoc.NameTable)

        ' XmlDocument rejects a declaration placed after the root element, so it is appended
        ' before the root.
        xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "UTF-8", "yes"))

        ' The root and its child elements use the same namespace URI, so the children serialize
        ' without their own xmlns declarations. The comment becomes the first child inside the
        ' root.
        Dim dnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "DeclarationReport", "http://www.onegate.eu/2010-01-01")
        dnode.AppendChild(xmldoc.CreateComment("Created by DorneLor NL"))

        ' Children are built and attached before the root is added to the document, after the
        ' declaration.
        dnode.AppendChild(CreateAdministrationNode(wb.Sheets("General Data"), xmldoc))
        dnode.AppendChild(CreateReportNode(wb, xmldoc))
        xmldoc.AppendChild(dnode)

        Return xmldoc
    End Function


    ''' <summary>
    ''' Reads the named ranges PP_FROM, PP_ID, PP_TO, PP_DOMAIN, PP_EMAIL and PP_LANG from the
    ''' sheet. A missing name makes ws.Range throw.
    ''' </summary>
    Public Function CreateAdministrationNode(ByVal ws As Excel.Worksheet, ByVal xmldoc As Xml.XmlDocument) As Xml.XmlNode
        Dim adminnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Administration", "http://www.onegate.eu/2010-01-01")

        Dim adminatt As Xml.XmlAttribute = xmldoc.CreateAttribute("creationTime")
        ' The "s" format writes local time as yyyy-MM-ddTHH:mm:ss with no offset.
        adminatt.Value = Now.ToString("s")
        adminnode.Attributes.Append(adminatt)

        Dim fromnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "From", "http://www.onegate.eu/2010-01-01")
        adminatt = xmldoc.CreateAttribute("declarerType")
        adminatt.Value = ws.Range("PP_FROM").Value
        fromnode.Attributes.Append(adminatt)
        fromnode.InnerText = ws.Range("PP_ID").Value
        adminnode.AppendChild(fromnode)


        Dim tonode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "To", "http://www.onegate.eu/2010-01-01")
        tonode.InnerText = ws.Range("PP_TO").Value
        adminnode.AppendChild(tonode)

        Dim domainnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Domain", "http://www.onegate.eu/2010-01-01")
        domainnode.InnerText = ws.Range("PP_DOMAIN").Value
        adminnode.AppendChild(domainnode)

        Dim respnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Response", "http://www.onegate.eu/2010-01-01")
        Dim mailnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Email", "http://www.onegate.eu/2010-01-01")
        ' Email is written even when empty, while Language below is added only when PP_LANG holds
        ' text. The mailnode variable is reused for that second element.
        mailnode.InnerText = ws.Range("PP_EMAIL").Value
        respnode.AppendChild(mailnode)
        If ws.Range("PP_LANG").Value <> "" Then
            mailnode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Language", "http://www.onegate.eu/2010-01-01")
            mailnode.InnerText = ws.Range("PP_LANG").Value
            respnode.AppendChild(mailnode)
        End If
        adminnode.AppendChild(respnode)

        Return adminnode

    End Function

    ''' <summary>
    ''' Sets the action, code, date and close attributes from the General Data named ranges, then
    ''' lets CreateData append the Data elements.
    ''' </summary>
    Public Function CreateReportNode(ByVal wb As Excel.Workbook, ByVal xmldoc As Xml.XmlDocument) As Xml.XmlNode
        Dim reportnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Report", "http://www.onegate.eu/2010-01-01")
        Dim reportatt As Xml.XmlAttribute = xmldoc.CreateAttribute("action")
        reportatt.Value = wb.Sheets("General Data").range("PP_ACTION").value
        reportnode.Attributes.Append(reportatt)

        reportatt = xmldoc.CreateAttribute("code")
        reportatt.Value = wb.Sheets("General Data").range("PP_CODE").value
        reportnode.Attributes.Append(reportatt)

        reportatt = xmldoc.CreateAttribute("date")
        reportatt.Value = wb.Sheets("General Data").range("PP_DATE").value
        reportnode.Attributes.Append(reportatt)

        reportatt = xmldoc.CreateAttribute("close")
        reportatt.Value = wb.Sheets("General Data").range("PP_CLOSE").value
        reportnode.Attributes.Append(reportatt)

        ' CreateData appends to the node it gets and returns that same node.
        reportnode = CreateData(wb, xmldoc, reportnode)
        Return reportnode
    End Function

    ''' <summary>
    ''' Sheets are visited in workbook order, so Data elements follow tab order. Hidden and very
    ''' hidden sheets are skipped.
    ''' </summary>
    Public Function CreateData(ByVal wb As Excel.Workbook, ByVal xmldoc As Xml.XmlDocument, ByVal reportnode As Xml.XmlNode) As Xml.XmlNode
        For Each wsheet As Excel.Worksheet In wb.Worksheets
            If wsheet.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                If IfTagged(wsheet) Then
                    reportnode = GetTaggedData(wsheet, reportnode)
                End If
            End If
        Next
        Return reportnode
    End Function

    Public Function IfTagged(ByVal ws As Excel.Worksheet) As Boolean
        ' Range.Find reuses the LookAt and SearchOrder last used in Excel when they are omitted,
        ' so whether "/DATA*" must match the whole cell depends on earlier searches.
        If ws.UsedRange.Find("/DATA*") IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a node containing the data contained in the provided worksheet
    ''' </summary>
    Public Function GetTaggedData(ByVal ws As Excel.Worksheet, ByVal reportnode As Xml.XmlNode) As Xml.XmlNode
        ' Find begins after the top-left cell of UsedRange, so a tag in that cell is found last.
        ' With xlPart, a "//DATA" closer also contains "/DATA"; the opening tag is expected to
        ' come first in the search.
        Dim datacell As Excel.Range = ws.UsedRange.Find("/DATA*", , , Excel.XlLookAt.xlPart, , Excel.XlSearchDirection.xlNext)
        ' The closer is searched independently of the opener found above, with LookAt left to
        ' Excel's last setting.
        Dim datacellend As Excel.Range = ws.UsedRange.Find("//DATA", , , , , Excel.XlSearchDirection.xlNext)
        Dim dataform As Xml.XmlNode
        Dim dataformatt As Xml.XmlAttribute
        Dim aTag As SchemaATag
        Dim startrowcode As Long
        Dim datarows As Long
        Dim firstcolcode As Long
        Dim lastcolcode As Long
        Dim endrowcode As Long
        Dim groupIds As Boolean

        If datacell IsNot Nothing Then
            ' The JSON must start at the seventh character, as in /DATA {...}. The /DIM tags read
            ' in CreateDims and ImportSchemaAData start at the sixth.
            aTag = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SchemaATag)(Mid(datacell.Value, 7))
            startrowcode = datacell.Row
            datarows = aTag.Rows
            ' Columns is "first:last" in column numbers, so "4:9" gives 4 and 9. A value without a
            ' colon makes index 1 out of range.
            firstcolcode = CLng(Split(aTag.Columns, ":")(0))
            lastcolcode = CLng(Split(aTag.Columns, ":")(1))
            endrowcode = datacellend.Row
            Try
                groupIds = aTag.groupIds
            Catch
                groupIds = False
            End Try
        End If

        ' Emits one Data element per /DATA block. The next block is searched from the row after
        ' the current closer, and because Find wraps to the top of the range, a hit at or above
        ' endrowcode means every block has been read.
        Do While datacell IsNot Nothing
            dataform = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Data", "http://www.onegate.eu/2010-01-01")
            dataformatt = xmldoc.CreateAttribute("form")
            ' The form is the sheet name up to its first space, so "T01 Assets" gives "T01".
            dataformatt.Value = Split(ws.Name, " ")(0)
            dataform.Attributes.Append(dataformatt)

            dataform = CreateDims(ws, xmldoc, dataform, startrowcode)
            ' A nihil attribute added by CreateDims means the form is declared empty, so no Item
            ' elements are written for it.
            If dataform.Attributes("action") Is Nothing Then
                For rowcode As Long = startrowcode + 1 To endrowcode
                    For colcode As Long = firstcolcode To lastcolcode
                        ' A cell becomes an Item only when its row code, its column code and its
                        ' value are all non-empty and the value is not "0". Zeros are never
                        ' reported. The tag row itself supplies the column codes.
                        If CStr(ws.Cells(rowcode, datarows).value) <> "" And CStr(ws.Cells(startrowcode, colcode).value) <> "" And CStr(ws.Cells(rowcode, colcode).value) <> "" And CStr(ws.Cells(rowcode, colcode).value) <> "0" Then
                            Dim itemnode As Xml.XmlNode = CreateItem(ws.Cells(rowcode, datarows).value, ws.Cells(startrowcode, colcode).value, ws.Cells(rowcode, colcode).NumberFormat, xmldoc, ws.Cells(rowcode, colcode).value, groupIds)
                            dataform.AppendChild(itemnode)
                        End If
                    Next
                Next
            End If
            reportnode.AppendChild(dataform)
            ' The search starts after column A of the row below the closer, so the next tag is
            ' found even when it sits in the first cell after the current block.
            datacell = ws.UsedRange.Find("/DATA*", ws.Cells(endrowcode + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
            datacellend = ws.UsedRange.Find("//DATA", ws.Cells(endrowcode + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
            If datacell IsNot Nothing Then
                ' Find wraps, so a tag at or above the last closer is one already processed, and
                ' the loop ends.
                If datacell.Row > endrowcode Then
                    aTag = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SchemaATag)(Mid(datacell.Value, 7))
                    startrowcode = datacell.Row
                    datarows = aTag.Rows
                    firstcolcode = CLng(Split(aTag.Columns, ":")(0))
                    lastcolcode = CLng(Split(aTag.Columns, ":")(1))
                    endrowcode = datacellend.Row
                    Try
                        groupIds = aTag.groupIds
                    Catch
                        groupIds = False
                    End Try
                Else
                    datacell = Nothing
                End If
            End If
        Loop
        Return reportnode
    End Function

    ''' <summary>
    ''' Adds Dim elements from the first /DIM block found after the tag row. Find wraps, so when no
    ''' /DIM lies below, the first /DIM block on the sheet is used instead. A /DATA tag with no /DIM
    ''' anywhere returns dataform unchanged.
    ''' </summary>
    Public Function CreateDims(ByVal ws As Excel.Worksheet, ByVal xmldoc As Xml.XmlDocument, ByVal dataform As Xml.XmlNode, ByVal startrow As Long) As Xml.XmlNode
        Dim dim1 As Excel.Range = ws.UsedRange.Find("/DIM*", ws.Cells(startrow, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
        Dim dim2 As Excel.Range = ws.UsedRange.Find("//DIM", ws.Cells(startrow, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)

        If dim1 IsNot Nothing Then
            Dim aTag As SchemaATag = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SchemaATag)(Mid(dim1.Value, 6))
            Dim startdimrow As Long = dim1.Row
            Dim enddimrow As Long = dim2.Row
            Dim dimpropcol As Long = aTag.Props
            Dim dimvalcol As Long = aTag.Vals
            ' Rows run from the /DIM tag row through its closer. Props and Vals name the property
            ' and value columns.
            For rowid As Integer = dim1.Row To dim2.Row
                ' "Nihil" with a value of "true" marks the whole form empty instead of producing a
                ' Dim element. Both texts are compared case-sensitively.
                If ws.Cells(rowid, dimpropcol).value = "Nihil" Then
                    If ws.Cells(rowid, dimvalcol).value = "true" Then
                        Dim dimnode As Xml.XmlAttribute = xmldoc.CreateAttribute("action")
                        dimnode.Value = "nihil"
                        dataform.Attributes.Append(dimnode)
                    End If
                ElseIf CStr(ws.Cells(rowid, dimpropcol).value) <> "" And CStr(ws.Cells(rowid, dimvalcol).value) <> "" Then
                    ' Only rows with both a property and a value produce a Dim element.
                    Dim dimnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Dim", "http://www.onegate.eu/2010-01-01")
                    Dim dimatt As Xml.XmlAttribute = xmldoc.CreateAttribute("prop")
                    dimatt.Value = ws.Cells(rowid, dimpropcol).value
                    dimnode.Attributes.Append(dimatt)
                    dimnode.InnerText = ws.Cells(rowid, dimvalcol).value
                    dataform.AppendChild(dimnode)
                End If
            Next
        End If

        Return dataform
    End Function

    ''' <summary>
    ''' Builds one Item whose Dim children come in a fixed order: optional CNTRY, COL, RUB unless
    ''' groupId is set, then the value. With groupId, the row code becomes the groupid attribute
    ''' instead of a RUB Dim.
    ''' </summary>
    Public Function CreateItem(ByVal rowcode As String, ByVal columncode As String, ByVal celltype As String, ByVal xmldoc As Xml.XmlDocument, ByVal value As String, Optional groupId As Boolean = False) As Xml.XmlNode
        Dim itemnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Item", "http://www.onegate.eu/2010-01-01")
        If groupId Then
            Dim groupatt As Xml.XmlAttribute = xmldoc.CreateAttribute("groupid")
            groupatt.Value = rowcode
            itemnode.Attributes.Append(groupatt)
        End If
        ' Column codes longer than three characters carry a two-letter country prefix, so "BE010"
        ' gives CNTRY "BE" and, below, COL "010".
        If columncode.Length > 3 Then
            Dim col As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Dim", "http://www.onegate.eu/2010-01-01")
            Dim countryatt As Xml.XmlAttribute = xmldoc.CreateAttribute("prop")
            countryatt.Value = "CNTRY"
            col.Attributes.Append(countryatt)
            col.InnerText = Left(columncode, 2)
            itemnode.AppendChild(col)
        End If
        Dim colnode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Dim", "http://www.onegate.eu/2010-01-01")
        Dim colatt As Xml.XmlAttribute = xmldoc.CreateAttribute("prop")
        colatt.Value = "COL"
        colnode.Attributes.Append(colatt)
        ' Short numeric codes are zero-padded to three, so "7" becomes "007" and "12" becomes
        ' "012". Short non-numeric codes stay as they are.
        If Len(columncode) < 3 And IsNumeric(columncode) Then
            columncode = Left("00000000", 3 - Len(columncode)) & columncode
        End If
        ' The last three characters are the column code, whether or not a country prefix was
        ' present.
        colnode.InnerText = Right(columncode, 3)
        itemnode.AppendChild(colnode)
        If Not groupId Then
            Dim rownode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Dim", "http://www.onegate.eu/2010-01-01")
            Dim rowatt As Xml.XmlAttribute = xmldoc.CreateAttribute("prop")
            rowatt.Value = "RUB"
            rownode.Attributes.Append(rowatt)
            rownode.InnerText = rowcode
            itemnode.AppendChild(rownode)
        End If
        Dim valuenode As Xml.XmlNode = xmldoc.CreateNode(Xml.XmlNodeType.Element, "Dim", "http://www.onegate.eu/2010-01-01")
        Dim valueatt As Xml.XmlAttribute = xmldoc.CreateAttribute("prop")
        valueatt.Value = GetCellType(celltype, value)
        If valueatt.Value = "VALNUM" Then
            ' Math.Round on a Double rounds halves to even, so 2.5 gives "2" and 3.5 gives "4".
            ' CDbl parses with the current culture and throws on non-numeric text.
            value = Math.Round(CDbl(value))
        End If
        If valueatt.Value = "VALDEC" Then
            ' Percent cells hold fractions, so 25% arrives as 0.25 in the current culture's text.
            ' Each decimalSeparator in the value becomes a period.
            value = value.Replace(decimalSeparator, ".")
        End If
        valuenode.Attributes.Append(valueatt)
        valuenode.InnerText = value
        itemnode.AppendChild(valuenode)

        Return itemnode
    End Function

    ''' <summary>
    ''' Maps the cell's NumberFormat to a value kind. Any unlisted format gives VALNUM, so a
    ''' non-numeric value in such a cell fails in CDbl in CreateItem.
    ''' </summary>
    Public Function GetCellType(ByVal celltype As String, ByVal value As String) As String
        Select Case celltype
            ' Percent formats with either decimal mark map to VALDEC.
            Case "0%", "0.00%", "0,00%", "0.0%", "0,0%" : Return "VALDEC"
            Case "0", "#,##0", "Number" : Return "VALNUM"
            ' A General cell decides by its content: "12.5" gives VALNUM and "abc" gives
            ' VALSTRING.
            Case "General"
                If IsNumeric(value) Then
                    Return "VALNUM"
                Else
                    Return "VALSTRING"
                End If
            Case Else
                Return "VALNUM"
        End Select
    End Function

    ''' <summary>
    ''' Reads a comma-separated text file, groups its lines by table and currency, and writes every
    ''' value into the matching /DATA block of the sheet named by the table. A currency matching no
    ''' /DIM block gets a copied, cleared block with its CUR and CBRK rows set. Missing columns are
    ''' added by copying. All failures are collected and passed to SaveErrors instead of stopping
    ''' the run.
    ''' </summary>
    Public Sub ImportSchemaAData(Optional ByVal cleardata As Boolean = False)
        Dim xlapp As Excel.Application = Globals.ThisAddIn.Application
        ' Events and screen updating stay off during the import and are switched back on after all
        ' tables are processed.
        xlapp.EnableEvents = False
        xlapp.ScreenUpdating = False
        Dim wb As Excel.Workbook = xlapp.ActiveWorkbook

        Dim astructure As New List(Of SchemaASourceDataTables)
        Dim aTag As SchemaATag
        Dim startrowcode As Long
        Dim endrowcode As Long
        Dim dimpropcol As Long
        Dim dimvalcol As Long
        Dim addrows As Boolean
        Dim datacell As Excel.Range
        Dim datacellend As Excel.Range
        Dim importerrors As New Text.StringBuilder
        Dim dialog As New OpenFileDialog
        With dialog
            .Filter = "Text files (*.txt) | *.txt"
        End With

        ' Clearing runs before the file dialog, so it takes effect even when the dialog is
        ' cancelled.
        If cleardata = True Then ClearXMLData()

        dialog.ShowDialog()

        ' A cancelled dialog leaves FileName empty. The import is skipped, but SaveErrors and the
        ' final message still run.
        If dialog.FileName <> "" Then
            Dim filereader As IO.StreamReader
            filereader = New IO.StreamReader(dialog.FileName)
            Dim linecount As Long = 0

            Dim data() As String
            Do While (filereader.Peek() <> -1)
                linecount += 1
                ' Fields are table, currency, country, group id, column code, row code and value.
                ' For "T01,EUR,,,010,020,1500", the value 1500 goes to row 020, column 010 of
                ' table T01 for EUR. Splitting has no quoting, so a comma inside a value shifts
                ' the fields, and fields past the seventh are ignored.
                data = Split(filereader.ReadLine(), ",")
                ' A blank or short line holds no data item and is skipped.
                If UBound(data) < 6 Then Continue Do

                ' The table entries are Structures, so Find returns a copy, but that copy's items
                ' field refers to the same List. Adding to it therefore changes the stored table.
                If astructure.FindAll(Function(x) x.tablename = data(0) And x.currency = data(1)).Count > 0 Then
                    astructure.Find(Function(x) x.tablename = data(0) And x.currency = data(1)).items.Add(New SchemaASourceDataItems With {
                                                                                                          .country = data(2),
                                                                                                          .groupid = data(3),
                                                                                                          .columncode = data(4),
                                                                                                          .rowcode = data(5),
                                                                                                          .value = data(6)
                    })
                Else
                    astructure.Add(New SchemaASourceDataTables With {
                    .tablename = data(0),
                    .currency = data(1),
                    .items = New List(Of SchemaASourceDataItems)
                    })
                    astructure.Find(Function(x) x.tablename = data(0) And x.currency = data(1)).items.Add(New SchemaASourceDataItems With {
                    .country = data(2),
                    .groupid = data(3),
                    .columncode = data(4),
                    .rowcode = data(5),
                    .value = data(6)
                    })
                End If
            Loop
            filereader.Close()

            ' The percentage divides by linecount, which also counts skipped lines. With 200 lines
            ' holding 150 items, the status bar tops out at 75%.
            Dim counterperrun As Long = 0

            For Each t As SchemaASourceDataTables In astructure

                xlapp.ScreenUpdating = True
                Dim tablerange As New XMLDataRange
                xlapp.ScreenUpdating = False


                Try

                    ' The table name must equal a sheet name. Otherwise the indexer throws, and
                    ' the outer Catch logs the table.
                    Dim xlsheet As Excel.Worksheet = wb.Sheets(t.tablename)
                    Dim tablerangestart As Long = 1
                    Dim foundCurrency As Boolean = True
                    ' Without a currency, foundCurrency stays True and the first /DATA block after
                    ' A1 is used.
                    If t.currency <> "" Then

                        foundCurrency = False
                        endrowcode = 0
                        Try
                            Do While foundCurrency = False
                                ' Each pass searches from the row after the previous /DIM closer.
                                ' If no /DIM exists, datacell is Nothing, reading Row throws, and
                                ' the Catch treats the currency as not found.
                                datacell = xlsheet.UsedRange.Find("/DIM*", xlsheet.Cells(endrowcode + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                                datacellend = xlsheet.UsedRange.Find("//DIM", xlsheet.Cells(endrowcode + 1, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                                ' Find wraps, so a /DIM at or above the last closer means all
                                ' blocks were checked without a match.
                                If datacell.Row > endrowcode Then
                                    aTag = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SchemaATag)(Mid(datacell.Value, 6))
                                    startrowcode = datacell.Row
                                    endrowcode = datacellend.Row
                                    dimpropcol = aTag.Props
                                    dimvalcol = aTag.Vals
                                    For i As Integer = startrowcode To endrowcode
                                        ' A block matches when a CUR row equals the currency and
                                        ' the row above is CBRK "5", or when the row above is CBRK
                                        ' "2" and the currency equals "AA" followed by the CUR
                                        ' value. So CBRK 5 with CUR EUR matches "EUR", and CBRK 2
                                        ' with CUR X matches "AAX".
                                        If xlsheet.Cells(i, dimpropcol).value = "CUR" And ((CStr(xlsheet.Cells(i, dimvalcol).value) = t.currency And xlsheet.Cells(i - 1, dimpropcol).value = "CBRK" And CStr(xlsheet.Cells(i - 1, dimvalcol).value) = "5") Or (xlsheet.Cells(i - 1, dimpropcol).value = "CBRK" And CStr(xlsheet.Cells(i - 1, dimvalcol).value) = "2" And t.currency = "AA" & xlsheet.Cells(i, dimvalcol).value)) Then
                                            foundCurrency = True
                                            Exit Do
                                        End If
                                    Next
                                    ' Exit Do skips this line on a match. tablerangestart then
                                    ' keeps the previous block's closer row, or 1 for the first
                                    ' block, and the /DATA search below starts from there.
                                    tablerangestart = datacellend.Row
                                Else
                                    Exit Do
                                End If
                            Loop
                        Catch ex As Exception
                            foundCurrency = False
                        End Try
                    End If
                    If foundCurrency Then
                        ' Takes the first /DATA block after tablerangestart and keeps its existing
                        ' values.
                        datacell = xlsheet.UsedRange.Find("/DATA*", xlsheet.Cells(tablerangestart, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        datacellend = xlsheet.UsedRange.Find("//DATA", xlsheet.Cells(tablerangestart, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        ' And evaluates both sides, so a missing /DATA block throws on Row and is
                        ' logged by the outer Catch.
                        If datacell IsNot Nothing And datacell.Row > tablerangestart Then
                            tablerange = GetXMLRange(datacell, datacellend, xlsheet, False)
                        End If
                    Else
                        ' No matching block: the first /DATA block is copied five rows below the
                        ' used range and cleared, then the first /DIM block is copied one row
                        ' below that. The copy's CUR and CBRK rows are rewritten so that later
                        ' imports for this currency match it.
                        tablerangestart = 1
                        datacell = xlsheet.UsedRange.Find("/DATA*", xlsheet.Cells(tablerangestart, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        datacellend = xlsheet.UsedRange.Find("//DATA", xlsheet.Cells(tablerangestart, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        ' The old row count marks where the searches for the pasted copy begin.
                        ' For UsedRange rows 1 to 120, the copy lands at row 125 and the search
                        ' starts after row 120.
                        tablerangestart = xlsheet.UsedRange.Rows.Count
                        ' The copied range runs from column A of the tag row to the closer cell.
                        xlsheet.Range(xlsheet.Cells(datacell.Row, 1), datacellend).Copy(xlsheet.UsedRange.Cells(xlsheet.UsedRange.Rows.Count, 1).offset(5, 0))
                        datacell = xlsheet.UsedRange.Find("/DATA*", xlsheet.Cells(tablerangestart, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        datacellend = xlsheet.UsedRange.Find("//DATA", xlsheet.Cells(tablerangestart, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        tablerange = GetXMLRange(datacell, datacellend, xlsheet, True)
                        tablerangestart = 0
                        ' tablerangestart 0 makes this search start at row 1, picking the first
                        ' /DIM block on the sheet as the template.
                        datacell = xlsheet.UsedRange.Find("/DIM*", xlsheet.Cells(tablerangestart + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        datacellend = xlsheet.UsedRange.Find("//DIM", xlsheet.Cells(tablerangestart + 1, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        tablerangestart = xlsheet.UsedRange.Rows.Count
                        xlsheet.Range(xlsheet.Cells(datacell.Row, 1), datacellend).Copy(xlsheet.UsedRange.Cells(xlsheet.UsedRange.Rows.Count, 1).offset(1, 0))
                        datacell = xlsheet.UsedRange.Find("/DIM*", xlsheet.Cells(tablerangestart + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)
                        datacellend = xlsheet.UsedRange.Find("//DIM", xlsheet.Cells(tablerangestart + 1, 1), , , Excel.XlSearchOrder.xlByRows, Excel.XlSearchDirection.xlNext)

                        startrowcode = datacell.Row
                        endrowcode = datacellend.Row

                        ' dimpropcol and dimvalcol still hold the columns of the last /DIM tag
                        ' parsed in the currency search. Setting CBRK to "5" makes the copy
                        ' satisfy the first match rule next time.
                        For rowid As Integer = startrowcode To endrowcode
                            If xlsheet.Cells(rowid, dimpropcol).value = "CUR" Then
                                xlsheet.Cells(rowid, dimvalcol).value = t.currency
                            ElseIf xlsheet.Cells(rowid, dimpropcol).value = "CBRK" Then
                                xlsheet.Cells(rowid, dimvalcol).value = "5"
                            End If
                        Next

                    End If

                    ' ValueRange stays Nothing when no block was assigned, which is logged as a
                    ' missing table.
                    If tablerange.ValueRange IsNot Nothing Then

                        ' Row and column codes are copied into arrays once for fast FindIndex
                        ' lookups. Empty cells become "", so the Equals and EndsWith calls never
                        ' see Nothing.
                        Dim rowrange(tablerange.RowRange.Rows.Count - 1) As String
                        For rowcodecell As Integer = 0 To tablerange.RowRange.Rows.Count - 1
                            rowrange(rowcodecell) = If(CStr(tablerange.RowRange.Cells(rowcodecell + 1, 1).Value), "")
                        Next
                        Dim columnrange(tablerange.ColumnRange.Columns.Count - 1) As String
                        For colcodecell As Integer = 0 To tablerange.ColumnRange.Columns.Count - 1
                            columnrange(colcodecell) = If(CStr(tablerange.ColumnRange.Cells(1, colcodecell + 1).Value), "")
                        Next

                        Dim datarange(tablerange.ValueRange.Rows.Count - 1, tablerange.ValueRange.Columns.Count - 1) As Object


                        For Each di As SchemaASourceDataItems In t.items
                            counterperrun += 1
                            xlapp.StatusBar = "Importing data (" & CInt((counterperrun / linecount) * 100) & "%)..."
                            Dim posrownumber As Long = -1
                            Dim poscolumnnumber As Long = -1
                            Dim poscolumncode As Long = -1
                            Dim poscolumncount As Long = -1

                            ' Row codes match case-insensitively. A missing row code leaves
                            ' posrownumber at -1, and the item is logged below.
                            posrownumber = Array.FindIndex(rowrange, Function(x) x.Equals(di.rowcode, StringComparison.InvariantCultureIgnoreCase))


                            If posrownumber = -1 And addrows Then
                                xlsheet.Cells.EntireRow(tablerange.RowRange.Cells(tablerange.RowRange.Rows.Count, 1).row, 1).Insert(Excel.XlInsertShiftDirection.xlShiftDown, Excel.XlInsertFormatOrigin.xlFormatFromLeftOrAbove)
                                posrownumber = tablerange.RowRange.Rows.Count
                                tablerange.RowRange.Cells(tablerange.RowRange.Rows.Count, 1).value = di.rowcode
                            End If

                            ' Column headers are country plus column code, so "BE" and "010" look
                            ' for "BE010".
                            poscolumnnumber = Array.FindIndex(columnrange, Function(x) x.Equals(di.country & di.columncode, StringComparison.InvariantCultureIgnoreCase))
                            ' Only a line with a country can trigger growth. If no header ends
                            ' with the column code, or the code is empty, one column is added;
                            ' otherwise the whole country group of the first such column is
                            ' copied.
                            If poscolumnnumber = -1 And di.country <> "" Then
                                poscolumncode = Array.FindIndex(columnrange, Function(x) x.EndsWith(di.columncode, StringComparison.InvariantCultureIgnoreCase))
                                If poscolumncode = -1 Or di.columncode = "" Then
                                    poscolumncount = -1
                                    ' The copy starts two rows above the value range so the
                                    ' tag-row header goes with the new column. Cells whose formula
                                    ' starts with = or / are kept; the rest are cleared below.
                                    tablerange.ValueRange.Offset(-2, 0).Resize(tablerange.ValueRange.Rows.Count + 2, 1).Copy()
                                    ' With the copy still on the clipboard, Insert places the
                                    ' copied cells one column past the right edge and shifts the
                                    ' rest right.
                                    tablerange.ValueRange.Offset(-2, 0).Cells(1, tablerange.ValueRange.Columns.Count).Offset(0, 1).insert(Excel.XlInsertShiftDirection.xlShiftToRight)

                                    ' Ending cut-copy mode drops the clipboard marquee, so later
                                    ' inserts shift plain cells instead of pasting the copy again.
                                    xlapp.CutCopyMode = False
                                    ' The new column keeps only formulas and cells whose formula
                                    ' starts with "/", which are tag texts; values are cleared.
                                    For Each rng As Excel.Range In tablerange.ValueRange.Columns(tablerange.ValueRange.Columns.Count).Offset(0, 1).cells
                                        If Left(rng.Formula, 1) <> "=" And Left(rng.Formula, 1) <> "/" Then
                                            rng.ClearContents()
                                        End If
                                    Next
                                    ' Raises the last column number stored in the tag text by one,
                                    ' so ":9" becomes ":10".
                                    datacell.Formula = Replace(datacell.Formula, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column + 1)

                                    ' A tag that computes its last column with COLUMN(I1) is moved
                                    ' to COLUMN(J1). Address is taken without $ signs to match
                                    ' that form.
                                    datacell.Formula = Replace(datacell.Formula, "COLUMN(" & Replace(xlsheet.Cells(1, tablerange.ColumnRange(tablerange.ColumnRange.Cells.Count).column).address, "$", "") & ")", "COLUMN(" & Replace(xlsheet.Cells(1, tablerange.ColumnRange(tablerange.ColumnRange.Cells.Count).column + 1).address, "$", "") & ")")
                                    ' The header range, the code array, ValueRange and the
                                    ' position are all refreshed, so the item lands in the new
                                    ' column.
                                    tablerange.ColumnRange = tablerange.ColumnRange.Resize(1, tablerange.ColumnRange.Columns.Count + 1)
                                    tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Columns.Count).value = di.country & di.columncode
                                    ReDim Preserve columnrange(tablerange.ColumnRange.Columns.Count - 1)
                                    For colcodecell As Integer = 0 To tablerange.ColumnRange.Columns.Count - 1
                                        columnrange(colcodecell) = If(CStr(tablerange.ColumnRange.Cells(1, colcodecell + 1).Value), "")
                                    Next
                                    tablerange.ValueRange = tablerange.ValueRange.Resize(tablerange.ValueRange.Rows.Count, tablerange.ValueRange.Columns.Count + 1)
                                    ReDim Preserve datarange(tablerange.ValueRange.Rows.Count - 1, tablerange.ValueRange.Columns.Count - 1)
                                    poscolumnnumber = Array.FindIndex(columnrange, Function(x) x.Equals(di.country & di.columncode, StringComparison.InvariantCultureIgnoreCase))
                                Else
                                    ' first_col is the first header longer than three characters
                                    ' not starting with "BE", or 1 when there is none. last_col is
                                    ' the position before the first three-character header, or -1
                                    ' when there is none.
                                    Dim first_col As Long = FindFirstColumn(tablerange.ColumnRange)
                                    Dim last_col As Long = FindLastColumn(tablerange.ColumnRange)
                                    ' FindOffset returns minus the count of filled rows from the
                                    ' header row upward. Relative to ValueRange, which starts one
                                    ' row below the header, this offset reaches exactly the first
                                    ' filled row.
                                    Dim datarows As Long = FindOffset(tablerange.ColumnRange)
                                    Dim currenttotalcolumn As Long

                                    ' No three-character header means the country columns run to
                                    ' the table's right edge.
                                    If last_col = -1 Then last_col = tablerange.ColumnRange.Cells.Count

                                    If first_col = 1 Then
                                        ' Group width is the span divided by the number of headers
                                        ' ending in the first header's last three characters.
                                        ' Twelve columns with three countries each having an "010"
                                        ' column give 4. When first_col is above 1, "BE" headers
                                        ' are left out of the count.
                                        currenttotalcolumn = CLng((last_col - first_col + 1) / Array.FindAll(columnrange, Function(x) x.EndsWith(Right(tablerange.ColumnRange.Cells(1, 1).value, 3))).Count)
                                    Else
                                        currenttotalcolumn = CLng((last_col - first_col + 1) / Array.FindAll(columnrange, Function(x) Not x.StartsWith("BE") And x.EndsWith(Right(tablerange.ColumnRange.Cells(1, 1).value, 3))).Count)
                                    End If
                                    ' Copies the group columns from the top filled header row down
                                    ' to the last value row. With an offset of -3 and 20 value
                                    ' rows, that is 23 rows.
                                    tablerange.ValueRange.Offset(datarows, first_col - 1).Resize(tablerange.ValueRange.Rows.Count + (datarows * -1), currenttotalcolumn).Copy()
                                    ' The copy goes in directly right of the group, shifting later
                                    ' columns right.
                                    tablerange.ValueRange.Offset(datarows, 0).Cells(1, last_col).Offset(0, 1).insert(Excel.XlInsertShiftDirection.xlShiftToRight)

                                    xlapp.CutCopyMode = False

                                    ' Values in the pasted group are cleared; formulas and cells
                                    ' whose value starts with "/" are kept.
                                    Dim newcolumnsrange As Excel.Range = tablerange.ValueRange.Cells(1, last_col).offset(0, 1).resize(tablerange.ValueRange.Rows.Count, currenttotalcolumn)
                                    For Each rng As Excel.Range In newcolumnsrange.Cells
                                        If Left(rng.Formula, 1) <> "=" And Left(rng.value, 1) <> "/" Then
                                            rng.ClearContents()
                                        End If
                                    Next

                                    ' If the group ended at the table edge, the tag's last column
                                    ' rises by the group width. Otherwise the COLUMN() reference
                                    ' moves right by the width, and a ":" number equal to the last
                                    ' header column minus the width is raised to that column.
                                    If last_col = tablerange.ColumnRange.Cells.Count Then
                                        datacell.Formula = Replace(datacell.Formula, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column + currenttotalcolumn)
                                    Else
                                        datacell.Formula = Replace(datacell.Formula, "COLUMN(" & Replace(xlsheet.Cells(1, tablerange.ColumnRange(tablerange.ColumnRange.Cells.Count).column).address, "$", "") & ")", "COLUMN(" & Replace(xlsheet.Cells(1, tablerange.ColumnRange(tablerange.ColumnRange.Cells.Count).column + currenttotalcolumn).address, "$", "") & ")")
                                        datacell.Formula = Replace(datacell.Formula, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column - currenttotalcolumn, ":" & tablerange.ColumnRange.Cells(1, tablerange.ColumnRange.Count).column)
                                    End If
                                    ' Within the new group's headers, the first group's two-letter
                                    ' prefix is replaced by the item's country, so "FR010" becomes
                                    ' "DE010".
                                    tablerange.ColumnRange.Cells(1, last_col).offset(0, 1).resize(1, currenttotalcolumn).Replace(Left(tablerange.ColumnRange.Cells(1, first_col).value, 2), di.country)

                                    ' The header and value ranges are widened here only when the
                                    ' group sat at the table's edge.
                                    If last_col = tablerange.ColumnRange.Cells.Count Then
                                        tablerange.ColumnRange = tablerange.ColumnRange.Resize(1, tablerange.ColumnRange.Columns.Count + currenttotalcolumn)
                                        tablerange.ValueRange = tablerange.ValueRange.Resize(tablerange.ValueRange.Rows.Count, tablerange.ValueRange.Columns.Count + currenttotalcolumn)
                                    End If

                                    ReDim Preserve columnrange(tablerange.ColumnRange.Columns.Count - 1)
                                    For colcodecell As Integer = 0 To tablerange.ColumnRange.Columns.Count - 1
                                        columnrange(colcodecell) = If(CStr(tablerange.ColumnRange.Cells(1, colcodecell + 1).Value), "")
                                    Next
                                    ReDim Preserve datarange(tablerange.ValueRange.Rows.Count - 1, tablerange.ValueRange.Columns.Count - 1)
                                    poscolumnnumber = Array.FindIndex(columnrange, Function(x) x.Equals(di.country & di.columncode, StringComparison.InvariantCultureIgnoreCase))
                                    Dim addrstring As String = tablerange.ValueRange.Cells(1, 1).resize(tablerange.ValueRange.Rows.Count, tablerange.ValueRange.Columns.Count - last_col).offset(0, last_col + currenttotalcolumn).Address
                                    ' Walks the value cells to the right of the inserted group, so
                                    ' summary formulas there can take in the new country.
                                    For Each rng As Excel.Range In tablerange.ValueRange.Cells(1, 1).resize(tablerange.ValueRange.Rows.Count, tablerange.ValueRange.Columns.Count - last_col).offset(0, last_col + currenttotalcolumn)
                                        If Left(rng.Formula, 1) = "=" Then
                                            ' Only formulas without ranges, with at least two
                                            ' arguments, and containing the row number as text are
                                            ' extended, such as =SUM(C5,G5) on row 5.
                                            If InStr(rng.Formula, ":", CompareMethod.Text) = 0 And InStr(rng.Formula, ",", CompareMethod.Text) > 0 And InStr(rng.Formula, rng.row, CompareMethod.Text) > 0 Then
                                                Try
                                                    Dim i As Long = 0
                                                    Dim j As String = ""
                                                    ' Walks the formula's arguments until one has a
                                                    ' five-character header (two-letter country plus
                                                    ' three-character code). The Mid(j, 3) in the Match
                                                    ' below keeps that code.
                                                    Do While Len(j) <> 5
                                                        Dim k As String = Split(Split(Split(rng.Formula, "(")(1), ")")(0), ",")(i)
                                                        j = xlsheet.Cells(tablerange.ColumnRange.Cells(1).Row, xlsheet.Range(k).Column).value
                                                        i += 1
                                                    Loop

                                                    ' Finds the header of the new country with the same
                                                    ' code in the header row and builds its relative
                                                    ' address on the formula's row.
                                                    Dim formulaAddress As String = Replace(xlsheet.Cells(rng.row, xlapp.WorksheetFunction.Match(di.country & Mid(j, 3), xlsheet.Cells(tablerange.ColumnRange.Cells(1).Row, 1).EntireRow, 0)).address, "$", "")
                                                    ' The new reference is added before the first
                                                    ' closing parenthesis, so =SUM(C5,G5) becomes
                                                    ' =SUM(C5,G5,K5).
                                                    rng.Formula = rng.Formula.split(")")(0) & "," & formulaAddress & ")" & rng.Formula.split(")")(1)
                                                Catch ex As Exception
                                                    ' A failure is logged with the sheet and cell
                                                    ' address, and the import goes on with the next
                                                    ' cell.
                                                    importerrors.Append("Could not update formula in " & rng.Parent.name & "!" & rng.Address(ReferenceStyle:=Excel.XlReferenceStyle.xlA1) & ": " & ex.Message & vbNewLine)
                                                End Try
                                            End If
                                        End If
                                    Next

                                End If
                            End If


                            ' A value is written only when both its row and its column were found.
                            If posrownumber > -1 And poscolumnnumber > -1 Then
                                ' Cells with no fill, or a solid white fill (RGB 16777215), are
                                ' writable. Any other fill marks a cell that must stay empty, and
                                ' the value is logged as refused.
                                If tablerange.ValueRange.Cells(posrownumber + 1, poscolumnnumber + 1).interior.pattern = Excel.XlPattern.xlPatternNone Or (tablerange.ValueRange.Cells(posrownumber + 1, poscolumnnumber + 1).interior.pattern = Excel.XlPattern.xlPatternSolid And tablerange.ValueRange.Cells(posrownumber + 1, poscolumnnumber + 1).interior.color = RGB(255, 255, 255)) Then
                                    tablerange.ValueRange.Cells(posrownumber + 1, poscolumnnumber + 1).value = di.value
                                Else
                                    importerrors.Append("Value " & di.value & " not inserted in cell " & tablerange.ValueRange.Parent.name & "!" & tablerange.ValueRange.Cells(posrownumber + 1, poscolumnnumber + 1).address & ": cell is forbidden." & vbNewLine)
                                End If
                            Else
                                importerrors.Append("Could not find cell for dataline with value " & di.value & " on row " & di.rowcode & " and column " & di.country & di.columncode & " in table " & t.tablename & " with currency " & t.currency & vbNewLine)
                            End If

                        Next
                    Else
                        ' Reached when no data block was assigned for the table.
                        importerrors.Append("Could not find tablerange " & t.tablename & " with currency " & t.currency & vbNewLine)
                    End If

                Catch ex As Exception
                    ' Any exception while handling a table, including a missing sheet, skips the
                    ' rest of that table and logs it.
                    importerrors.Append("Could not find tablerange " & t.tablename & " with currency " & t.currency & ": " & ex.Message & vbNewLine)
                End Try

            Next
        End If
        ' Restored after every table is processed. An exception escaping from file reading would
        ' skip these lines.
        xlapp.StatusBar = ""
        xlapp.EnableEvents = True
        xlapp.ScreenUpdating = True

        ' The messages are passed as one newline-separated text, even when nothing failed.
        SaveErrors(wb, importerrors.ToString)
        MsgBox("Importing finished.")

    End Sub


    ''' <summary>
    ''' Returns minus the number of consecutive non-empty rows starting at r and going up. For
    ''' example, a filled header row with two filled rows above it gives -3. ImportSchemaAData's
    ''' copy of a country group uses this to take the header rows along.
    ''' </summary>
    Public Function FindOffset(ByVal r As Excel.Range) As Long
        Dim xlapp As Excel.Application = Globals.ThisAddIn.Application
        Dim i As Long = 0
        ' CountIf with "<>" counts non-empty cells, so the loop stops at the first fully empty row
        ' above the header range.
        Do While xlapp.WorksheetFunction.CountIf(r.Offset(i, 0), "<>") > 0
            i -= 1
        Loop

        Return i
    End Function

    ''' <summary>
    ''' Returns the 1-based position before the first three-character header. For "BE010", "BE020",
    ''' "010" it gives 2; a three-character first header gives 0, and none gives -1.
    ''' </summary>
    Public Function FindLastColumn(ByVal r As Excel.Range) As Long
        Dim i As Long = 0
        For Each cell As Excel.Range In r.Cells
            i += 1
            ' Len counts the displayed text, so a numeric header 100 also counts as three
            ' characters.
            If Len(cell.value) = 3 Then
                Return i - 1
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first header longer than three characters that does not
    ''' start with "BE". For "BE010", "FR010" it gives 2, and with no such header it gives 1.
    ''' </summary>
    Public Function FindFirstColumn(ByVal r As Excel.Range) As Long
        Dim firstcolstart As Boolean = False
        Dim firstcol As Long
        Dim i As Long = 0
        For Each cell As Excel.Range In r.Cells
            i += 1
            If Len(cell.value) > 3 And Left(cell.value, 2) <> "BE" Then
                firstcolstart = True
                firstcol = i
                Exit For
            End If
        Next
        If firstcolstart = False Then firstcol = 1

        Return firstcol
    End Function

    ''' <summary>
    ''' Turns a /DATA tag and its closer into three ranges. With the tag in row 10, Rows 2, Columns
    ''' "4:9" and the closer in row 40, RowRange is B11:B40, ColumnRange is D10:I10 and ValueRange
    ''' is D11:I40, so column codes live in the tag row.
    ''' </summary>
    Public Function GetXMLRange(ByVal cl As Excel.Range, ByVal cle As Excel.Range, ByVal ws As Excel.Worksheet, ByVal cleardata As Boolean) As XMLDataRange
        Dim aTag As SchemaATag
        Dim startrowcode As Long
        Dim datarows As Long
        Dim firstcolcode As Long
        Dim lastcolcode As Long
        Dim endrowcode As Long
        Dim groupIds As Boolean
        Dim c As New XMLDataRange

        aTag = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SchemaATag)(Mid(cl.Value, 7))
        startrowcode = cl.Row
        datarows = aTag.Rows
        firstcolcode = CLng(Split(aTag.Columns, ":")(0))
        lastcolcode = CLng(Split(aTag.Columns, ":")(1))
        endrowcode = cle.Row
        Try
            groupIds = aTag.groupIds
        Catch
            groupIds = False
        End Try

        ' Both RowRange and ValueRange include the closer's row.
        c.RowRange = ws.Range(ws.Cells(startrowcode + 1, datarows), ws.Cells(endrowcode, datarows))
        c.ColumnRange = ws.Range(ws.Cells(startrowcode, firstcolcode), ws.Cells(startrowcode, lastcolcode))
        c.ValueRange = ws.Range(ws.Cells(startrowcode + 1, firstcolcode), ws.Cells(endrowcode, lastcolcode))

        ' Clearing keeps cells whose formula starts with "=", and empties everything else in the
        ' value block.
        If cleardata Then
            For Each child As Excel.Range In c.ValueRange
                If Left(child.Formula, 1) <> "=" Then child.ClearContents()
            Next
        End If

        Return c
    End Function

    ''' <summary>
    ''' For each sheet, walks the /DIM blocks from top to bottom and clears the first /DATA block
    ''' found after the current row. It then continues from that /DIM block's closer, so each pass
    ''' handles one block.
    ''' </summary>
    Public Sub ClearXMLData()
        Dim xlapp As Excel.Application = Globals.ThisAddIn.Application
        Dim wb As Excel.Workbook = xlapp.ActiveWorkbook
        Dim datacell As Excel.Range
        Dim datacellend As Excel.Range
        Dim i As Long = 1
        Dim lastdata As Long

        For Each ws In wb.Worksheets
            xlapp.StatusBar = "Clearing sheet " & ws.name & "..."
            i = 1
            lastdata = 0
            ' Stops when i passes the used row count. Setting i to 999999 forces that exit.
            Do While i < ws.usedrange.rows.count
                Try
                    ' The search begins after column A of row i+1; on the first pass that skips
                    ' row 1.
                    datacell = ws.UsedRange.Find("/DIM*", ws.Cells(i + 1, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows)
                    datacellend = ws.UsedRange.Find("//DIM", ws.Cells(i + 1, 1), , , Excel.XlSearchOrder.xlByRows)
                    ' Find wraps, so a /DIM at or above the last handled closer means the sheet is
                    ' done.
                    If datacell.Row > lastdata Then
                        lastdata = datacellend.Row
                        ' Searching from row i and checking Row > i keeps a wrapped hit from
                        ' clearing a block above the current position.
                        datacell = ws.UsedRange.Find("/DATA*", ws.Cells(i, 1), , Excel.XlLookAt.xlPart, Excel.XlSearchOrder.xlByRows)
                        datacellend = ws.UsedRange.Find("//DATA", ws.Cells(i, 1), , , Excel.XlSearchOrder.xlByRows)
                        If datacell IsNot Nothing And datacell.Row > i Then
                            GetXMLRange(datacell, datacellend, ws, True)
                        End If
                        i = lastdata
                    Else
                        i = 999999
                    End If
                Catch
                    ' A missing tag leaves datacell Nothing and makes Row throw; the Catch ends
                    ' the sheet.
                    i = 999999
                End Try
            Loop
        Next

    End Sub

    ''' <summary>
    ''' Loads the finished XML, sets the Report element's code to B2P2T and adds a schema reference
    ''' for every visible sheet that has a named range called the sheet name plus "_SchemaRef". A
    ''' sheet's reference is skipped when the same href is already present. The xlink prefix is
    ''' added here; the link prefix is expected from GetNSString.
    ''' </summary>
    Public Function AddSchemasAndPostParserToB2P2(ByVal xmlstr As String, ByVal wb As Excel.Workbook) As String
        Dim idestdoc As New Xml.XmlDocument
        idestdoc.LoadXml(xmlstr)
        Dim ns As Xml.XmlNamespaceManager = GetNSString(idestdoc)
        ns.AddNamespace("xlink", "http://www.w3.org/1999/xlink")
        ' local-name() finds Report whatever namespace it is in. A document without it throws
        ' here, outside any Catch.
        idestdoc.SelectSingleNode("//*[local-name()='Report']").Attributes("code").Value = "B2P2T"

        For Each ws As Excel.Worksheet In wb.Sheets
            If ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                Try
                    ' ws.Range throws for a missing name instead of returning Nothing; the empty
                    ' Catch then skips the sheet.
                    If ws.Range(ws.Name & "_SchemaRef") IsNot Nothing Then
                        If idestdoc.SelectSingleNode("//link:schemaRef[@xlink:href='" & ws.Range(ws.Name & "_SchemaRef").Value & "']", ns) Is Nothing Then
                            ' The element is created without a namespace URI. The closing Replace
                            ' calls turn its text into link:schemaRef with no xmlns="".
                            Dim schemanode As Xml.XmlNode = idestdoc.CreateElement("link:schemaRef")
                            Dim schemaatt As Xml.XmlAttribute = idestdoc.CreateAttribute("href", "http://www.w3.org/1999/xlink")
                            schemaatt.Value = ws.Range(ws.Name & "_SchemaRef").Value
                            schemanode.Attributes.Append(schemaatt)
                            schemaatt = idestdoc.CreateAttribute("type", "http://www.w3.org/1999/xlink")
                            schemaatt.Value = "simple"
                            schemanode.Attributes.Append(schemaatt)
                            ' Each new reference goes right after the first existing one, so
                            ' references for sheets A then B come out as first, B, A. Without any
                            ' existing link:schemaRef this throws and the sheet adds nothing.
                            idestdoc.SelectSingleNode("//link:schemaRef", ns).ParentNode.InsertAfter(schemanode, idestdoc.SelectSingleNode("//link:schemaRef", ns))
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        ' Deletes every xmlns="" in the text, so elements created without a namespace fall into
        ' their parent's default namespace when the string is read again.
        Return Replace(Replace(idestdoc.InnerXml, "<schemaRef", "<link:schemaRef"), "xmlns=""""", "")
    End Function

    ''' <summary>
    ''' Same as the B2P2 version, but sets the code to COREPT and first inserts a CustomParameters
    ''' element with one og_txn_vrs Dim after the Response element.
    ''' </summary>
    Public Function AddSchemasAndPostParserToB2P1(ByVal xmlstr As String, ByVal wb As Excel.Workbook) As String
        Dim idestdoc As New Xml.XmlDocument
        idestdoc.LoadXml(xmlstr)
        Dim ns As Xml.XmlNamespaceManager = GetNSString(idestdoc)
        ns.AddNamespace("xlink", "http://www.w3.org/1999/xlink")
        idestdoc.SelectSingleNode("//*[local-name()='Report']").Attributes("code").Value = "COREPT"

        ' Created without a namespace. Under a namespaced parent these elements serialize with
        ' xmlns="", which the final Replace removes.
        Dim cpnode As Xml.XmlNode = idestdoc.CreateElement("CustomParameters")
        Dim dimelement As Xml.XmlNode = idestdoc.CreateElement("Dim")
        Dim dimatt As Xml.XmlAttribute = idestdoc.CreateAttribute("prop")
        dimatt.Value = "og_txn_vrs"
        dimelement.Attributes.Append(dimatt)
        dimelement.InnerText = "BeCorep-2011-12-31"
        cpnode.AppendChild(dimelement)

        ' Becomes the next sibling of Response, inside the same parent.
        idestdoc.SelectSingleNode("//*[local-name()='Response']").ParentNode.InsertAfter(cpnode, idestdoc.SelectSingleNode("//*[local-name()='Response']"))

        For Each ws As Excel.Worksheet In wb.Sheets
            If ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                Try
                    If ws.Range(ws.Name & "_SchemaRef") IsNot Nothing Then
                        If idestdoc.SelectSingleNode("//link:schemaRef[@xlink:href='" & ws.Range(ws.Name & "_SchemaRef").Value & "']", ns) Is Nothing Then
                            Dim schemanode As Xml.XmlNode = idestdoc.CreateElement("link:schemaRef")
                            Dim schemaatt As Xml.XmlAttribute = idestdoc.CreateAttribute("href", "http://www.w3.org/1999/xlink")
                            schemaatt.Value = ws.Range(ws.Name & "_SchemaRef").Value
                            schemanode.Attributes.Append(schemaatt)
                            schemaatt = idestdoc.CreateAttribute("type", "http://www.w3.org/1999/xlink")
                            schemaatt.Value = "simple"
                            schemanode.Attributes.Append(schemaatt)
                            idestdoc.SelectSingleNode("//link:schemaRef", ns).ParentNode.InsertAfter(schemanode, idestdoc.SelectSingleNode("//link:schemaRef", ns))
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
        Next

        ' Both replacements apply to the whole document text, not only to the inserted nodes.
        Return Replace(Replace(idestdoc.InnerXml, "<schemaRef", "<link:schemaRef"), "xmlns=""""", "")
    End Function

    ''' <summary>
    ''' For each unit name taken from ei1024 elements, adds a missing unit declaration. It then sets
    ''' that unit as unitRef on every mi2822 whose context has the same s2c_dim:UI typed member as
    ''' the ei1024 that named it. A document without any unit is returned unchanged apart from
    ''' formatting.
    ''' </summary>
    Public Function RepairSII280(ByVal xmlstr As String) As String
        Dim xdoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlstr)
        ' First throws when no xbrl element exists, so the input must have one.
        Dim rootnode = xdoc.Descendants().First(Function(x) x.Name.LocalName = "xbrl")
        Dim contextrefs = xdoc.Descendants().Where(Function(x) x.Name.LocalName = "context").ToList
        Dim extnodes = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "ei1024").ToList
        Dim measurereflist As List(Of XElement) = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "mi2822").ToList
        ' Each mi2822 must point, through contextRef, to an existing context; otherwise First
        ' throws.
        Dim measurecontexts = measurereflist.Select(Function(x) contextrefs.First(Function(y) y.Attribute("id").Value = x.Attribute("contextRef")?.Value)).ToList
        ' Left as a deferred query, so every later use re-reads the document and sees units added
        ' in earlier iterations.
        Dim unitnodes = xdoc.Descendants.Where(Function(x) x.Name.LocalName = "unit")
        ' The name is the text after the last colon, so "iso4217:EUR" gives "EUR". Repeats are
        ' removed.
        Dim measureunitnames = extnodes.Select(Function(x) x.Value.Split(":").Last).Distinct
        Dim firstunit = unitnodes.FirstOrDefault
        If firstunit Is Nothing Then
            ' XDocument.ToString leaves out the XML declaration, here and at the end.
            Return xdoc.ToString
        End If
        ' Maps each measure context id to its UI typed member value, or Nothing when it has none.
        Dim contextuidList As New Dictionary(Of String, String)

        For Each cn In measurecontexts
            Dim uidstr = cn.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = "typedMember" And x.Attribute("dimension")?.Value = "s2c_dim:UI")?.Value
            contextuidList.Add(cn.Attribute("id").Value, uidstr)
        Next

        For Each msunit In measureunitnames
            ' A unit's Value joins its measure texts, so an existing "iso4217:EUR" unit counts as
            ' EUR.
            If unitnodes.Any(Function(x) x.Value.Split(":").Last = msunit) Then
            Else
                ' New units go before the first existing unit, which stays fixed, so new units
                ' appear in the order found, ahead of the old ones.
                firstunit.AddBeforeSelf(New System.Xml.Linq.XElement(XElement.Parse("<xbrli:unit xmlns:xbrli=""http://www.xbrl.org/2003/instance"" id=""" & msunit & """><xbrli:measure xmlns:xbrli=""http://www.xbrl.org/2003/instance"">iso4217:" & msunit & "</xbrli:measure></xbrli:unit>")))
                ' Contains matches substrings, so every ei1024 whose text holds the unit name is
                ' treated as using it.
                For Each ei In extnodes.Where(Function(x) x.Value.Contains(msunit))
                    Dim contextdims = contextrefs.First(Function(x) x.Attribute("id").Value = ei.Attribute("contextRef")?.Value)
                    Dim uid = contextdims.Descendants.FirstOrDefault(Function(x) x.Name.LocalName = "typedMember" And x.Attribute("dimension")?.Value = "s2c_dim:UI")?.Value

                    ' An ei1024 whose context has no UI member changes nothing.
                    If uid Is Nothing Then
                    Else
                        ' Every mi2822 whose context shares the UI value gets the unit. Those
                        ' elements must already carry a unitRef attribute, or setting Value
                        ' throws.
                        Dim contexts = contextuidList.Where(Function(x) x.Value = uid)
                        Dim contextids = contexts.Select(Function(x) x.Key)

                        For Each relevantmi In measurereflist.Where(Function(x) contextids.Contains(x.Attribute("contextRef")?.Value))
                            relevantmi.Attribute("unitRef").Value = msunit
                        Next
                    End If
                Next
            End If
        Next

        Return xdoc.ToString
    End Function

    ''' <summary>
    ''' Ranges of one /DATA block as built by GetXMLRange. ImportSchemaAData widens ColumnRange and
    ''' ValueRange as columns are added; a Nothing ValueRange means no block was assigned.
    ''' </summary>
    Structure XMLDataRange
        Public RowRange As Excel.Range
        Public ColumnRange As Excel.Range
        Public ValueRange As Excel.Range
    End Structure

    ''' <summary>
    ''' One tagged cell for the AIFM build. name, type and complextype come from guidance columns C,
    ''' D and E, and an empty complextype makes the schema search span the whole file.
    ''' </summary>
    Structure XMLdata
        Public name As String
        Public value As String
        Public type As String
        Public complextype As String
    End Structure

    ''' <summary>
    ''' The JSON of a /DATA tag in the AIFM sheets: ;-separated column numbers of codes and data.
    ''' </summary>
    Structure Tagdata
        Public codecolumn As String
        Public datacolumn As String
    End Structure

    ''' <summary>
    ''' The JSON of a /DATA or /DIM tag: Rows is the row-code column, Columns first:last, Props and
    ''' Vals the property and value columns of a /DIM block.
    ''' </summary>
    Structure SchemaATag
        Public Rows As Long
        Public Columns As String
        ''' <summary>
        ''' When true, CreateItem writes the row code as a groupid attribute instead of a RUB Dim.
        ''' Fields missing from the tag JSON keep their defaults, so false, zero or Nothing.
        ''' </summary>
        Public groupIds As Boolean
        Public Props As Long
        Public Vals As Long
    End Structure

    ''' <summary>
    ''' One table and currency pair from the import file. The key is matched case-sensitively, and
    ''' items is a shared List even when the Structure is copied.
    ''' </summary>
    Structure SchemaASourceDataTables
        Public tablename As String
        Public currency As String
        Public items As List(Of SchemaASourceDataItems)
    End Structure

    ''' <summary>
    ''' One import line. All fields stay text; the value is written to the cell as given.
    ''' </summary>
    Structure SchemaASourceDataItems
        Public country As String
        Public groupid As String
        Public columncode As String
        Public rowcode As String
        Public value As String
    End Structure

End Module

''' <summary>
''' Numbering follows the Win32_Printer PrinterStatus codes reported by WMI, so the values must stay
''' as they are.
''' </summary>
Public Enum PrinterStatus
	Other = 1
	Unknown = 2
	Idle = 3
	Printing = 4
	Warmup = 5
	Stopped = 6
	Offline = 7
End Enum

''' <summary>
''' Values mirror Word's WdOpenFormat constants. Several names share one value, so turning a number
''' back into a name gives no fixed choice among them.
''' </summary>
Public Enum WordOpenFileFormat
	''' <summary>
	''' The file converter that's best suited to opening the file is used.
	''' </summary> 
	wdOpenFormatAllWord = 6

	''' <summary>
	''' Word tries all installed file converters in the following order: 
	''' DOC, XMLDocument, XMLTemplate, Template97, Template, RTF, 
	''' UnicodeText (UTF-16 little endian byte order), Text.
	''' </summary> 
	wdOpenFormatAuto = 0

	''' <summary>
	''' Opens the file as a Word document.
	''' </summary> 
	wdOpenFormatDocument = 1

	''' <summary>
	''' Shares 5 with wdOpenFormatUnicodeText, just as Document97 and Template97 share 1 and 2 with
	''' Document and Template.
	''' </summary>
	wdOpenFormatEncodedText = 5

	''' <summary>
	''' Opens the file as a rich-text format (RTF) file.
	''' </summary> 
	wdOpenFormatRTF = 3

	''' <summary>
	''' Opens the file as a Word template.
	''' </summary> 
	wdOpenFormatTemplate = 2

	''' <summary>
	''' The file is inserted as paragraphs of text.
	''' </summary> 
	wdOpenFormatText = 4

	wdOpenFormatUnicodeText = 5

	''' <summary>
	''' Opens the file in as a Web page.
	''' </summary> 
	wdOpenFormatWebPages = 7

	''' <summary>
	'''  Opens the file as an XML document.
	'''  </summary>
	wdOpenFormatXML = 8

	''' <summary>
	'''  Opens the file as a Word template by using the file converter that 
	'''  is best suited to opening the file. 
	'''  </summary> 
	wdOpenFormatAllWordTemplates = 13

	''' <summary>
	''' An opened file is opened as a Word document.
	''' </summary> 
	wdOpenFormatDocument97 = 1

	wdOpenFormatTemplate97 = 2

	''' <summary>
	'''  Open the file as a Word XML document. 
	'''  </summary> 
	wdOpenFormatXMLDocument = 9

	''' <summary>
	'''  Open the file as a Microsoft Office Word 2007 macro-enabled XML 
	'''  document. 
	'''  </summary> 
	wdOpenFormatXMLDocumentMacroEnabled = 10

	''' <summary>
	'''  Open the file as a Word XML template. 
	'''  </summary> 
	wdOpenFormatXMLTemplate = 11

	''' <summary>
	'''  Open the file as a Microsoft Office Word 2007 macro-enabled XML 
	'''  template. 
	'''  </summary> 
	wdOpenFormatXMLTemplateMacroEnabled = 12
End Enum

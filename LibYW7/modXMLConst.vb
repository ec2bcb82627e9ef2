''' <summary>
''' Holds the literal text of the project file's XML tags, angle brackets included, so code can
''' match or write tags as plain strings. Each element has an open and a close constant meant to be
''' used together. Collections use a set tag that wraps its single-item tag, for example
''' &lt;PROJECTNOTES&gt; around each &lt;PROJECTNOTE&gt; and &lt;WCLog&gt; around each &lt;WC&gt;.
''' The YWRITER5, YWRITER6 and YWRITER7 pairs are the root tags of the whole file. XML tag names are
''' case sensitive, so the mixed-case WCLog and WC must stay exactly as written.
''' </summary>
Public Module modXMLConst
  Public Const XMLOpenYW5Tag As String = "<YWRITER5>"            'XML projects have this at the start of the file.
  Public Const XMLCloseYW5Tag As String = "</YWRITER5>"          ' and this at the end
  Public Const XMLOpenYW6Tag As String = "<YWRITER6>"            ' Updated date YW6 XML projects have this at the start of the file.
  Public Const XMLCloseYW6Tag As String = "</YWRITER6>"          ' and this at the end
  Public Const XMLOpenYW7Tag As String = "<YWRITER7>"            ' Updated date YW7 XML projects have this at the start of the file.
  Public Const XMLCloseYW7Tag As String = "</YWRITER7>"          ' and this at the end

  Public Const XMLOPENNOTETAG As String = "<PROJECTNOTE>"
  Public Const XMLCLOSENOTETAG As String = "</PROJECTNOTE>"
  Public Const XMLOPENNOTESETTAG As String = "<PROJECTNOTES>"
  Public Const XMLCLOSENOTESETTAG As String = "</PROJECTNOTES>"

  Public Const XMLOPENVARTAG As String = "<PROJECTVAR>"
  Public Const XMLCLOSEVARTAG As String = "</PROJECTVAR>"
  Public Const XMLOPENVARSETTAG As String = "<PROJECTVARS>"
  Public Const XMLCLOSEVARSETTAG As String = "</PROJECTVARS>"

  Public Const XMLOPENEXPTAG As String = "<PROJECTEXP>"
  Public Const XMLCLOSEEXPTAG As String = "</PROJECTEXP>"
  Public Const XMLOPENEXPSETTAG As String = "<PROJECTEXPS>"
  Public Const XMLCLOSEEXPSETTAG As String = "</PROJECTEXPS>"

  Public Const XMLOPENBOOKTAG As String = "<PROJECTBOOK>"
  Public Const XMLCLOSEBOOKTAG As String = "</PROJECTBOOK>"
  Public Const XMLOPENBOOKSETTAG As String = "<PROJECTBOOKS>"
  Public Const XMLCLOSEBOOKSETTAG As String = "</PROJECTBOOKS>"

  Public Const XMLOPENPARTTAG As String = "<PROJECTPART>"
  Public Const XMLCLOSEPARTTAG As String = "</PROJECTPART>"
  Public Const XMLOPENPARTSETTAG As String = "<PROJECTPARTS>"
  Public Const XMLCLOSEPARTSETTAG As String = "</PROJECTPARTS>"

  Public Const XMLOpenWCTag As String = "<WC>"
  Public Const XMLCloseWCTag As String = "</WC>"
  Public Const XMLOpenWCSetTag As String = "<WCLog>"
  Public Const XMLCloseWCSetTag As String = "</WCLog>"

  Public Const XMLOpenChaptersTag As String = "<CHAPTERS>"
  Public Const XMLCloseChaptersTag As String = "</CHAPTERS>"

  Public Const XMLOpenChapterTag As String = "<CHAPTER>"
  Public Const XMLCloseChapterTag As String = "</CHAPTER>"

  Public Const XMLOpenLocsTag As String = "<LOCATIONS>"
  Public Const XMLCloseLocsTag As String = "</LOCATIONS>"
  Public Const XMLOpenLocTag As String = "<LOCATION>"
  Public Const XMLCloseLocTag As String = "</LOCATION>"

  Public Const XMLOpenScenesTag As String = "<SCENES>"
  Public Const XMLCloseScenesTag As String = "</SCENES>"

  Public Const XMLOpenSceneTag As String = "<SCENE>"
  Public Const XMLCloseSceneTag As String = "</SCENE>"

  Public Const XMLOpenCharsTag As String = "<CHARACTERS>"
  Public Const XMLCloseCharsTag As String = "</CHARACTERS>"

  Public Const XMLOpenCharTag As String = "<CHARACTER>"
  Public Const XMLCloseCharTag As String = "</CHARACTER>"

  Public Const XMLOpenItemsTag As String = "<ITEMS>"
  Public Const XMLCloseItemsTag As String = "</ITEMS>"

  Public Const XMLOpenItemTag As String = "<ITEM>"
  Public Const XMLCloseItemTag As String = "</ITEM>"


End Module

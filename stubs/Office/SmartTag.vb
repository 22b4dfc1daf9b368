' Stand-in for Word's object model: the smart document interface that Word calls on a pane
' handler, and the property bag that the host hands it. No Word here; see README.
Namespace Microsoft.Office.Interop.SmartTag

    ''' <summary>
    ''' Word's C_TYPE also has other kinds, such as link, label, checkbox, listbox and radio group,
    ''' and numbers its members differently; this stub has only these six.
    ''' </summary>
    Public Enum C_TYPE
        C_TYPE_HELP = 1
        C_TYPE_BUTTON
        C_TYPE_IMAGE
        C_TYPE_TEXTBOX
        C_TYPE_COMBO
        C_TYPE_DOCUMENTFRAGMENT
    End Enum

    ''' <summary>
    ''' Properties of a pane control, written by the handler; the host implements it and reads them.
    ''' </summary>
    Public Interface ISmartDocProperties
        Sub Write(ByVal Key As String, ByVal Value As String)
    End Interface

    ''' <summary>
    ''' What the host calls on a smart document's handler. Lists are 1-based: the host hands in a
    ''' 1-based List and passes the 1-based Selected item; InitialSelected -1 means none.
    ''' </summary>
    Public Interface ISmartDocument
        Sub SmartDocInitialize(ByVal ApplicationName As String, ByVal Document As Object, ByVal SolutionPath As String, ByVal SolutionRegKeyRoot As String)
        ReadOnly Property SmartDocXmlTypeCount() As Integer
        ReadOnly Property SmartDocXmlTypeName(ByVal XMLTypeID As Integer) As String
        ReadOnly Property SmartDocXmlTypeCaption(ByVal XMLTypeID As Integer, ByVal LocaleID As Integer) As String
        ReadOnly Property ControlCount(ByVal XMLTypeName As String) As Integer
        ReadOnly Property ControlID(ByVal XMLTypeName As String, ByVal ControlIndex As Integer) As Integer
        ReadOnly Property ControlNameFromID(ByVal ControlID As Integer) As String
        ReadOnly Property ControlTypeFromID(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer) As C_TYPE
        ReadOnly Property ControlCaptionFromID(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object) As String
        Sub PopulateActiveXProps(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByVal ActiveXPropBag As ISmartDocProperties)
        Sub PopulateCheckbox(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef Checked As Boolean)
        Sub PopulateDocumentFragment(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef DocumentFragment As String)
        Sub PopulateHelpContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef Content As String)
        Sub PopulateImage(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef ImageSrc As String)
        Sub PopulateListOrComboContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef List As System.Array, ByRef Count As Integer, ByRef InitialSelected As Integer)
        Sub PopulateOther(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties)
        Sub PopulateRadioGroup(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef List As System.Array, ByRef Count As Integer, ByRef InitialSelected As Integer)
        Sub PopulateTextboxContent(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal LocaleID As Integer, ByVal Text As String, ByVal Xml As String, ByVal Target As Object, ByVal Props As ISmartDocProperties, ByRef Value As String)
        Sub ImageClick(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal Target As Object, ByVal Text As String, ByVal Xml As String, ByVal LocaleID As Integer, ByVal XCoordinate As Integer, ByVal YCoordinate As Integer)
        Sub InvokeControl(ByVal ControlID As Integer, ByVal ApplicationName As String, ByVal Target As Object, ByVal Text As String, ByVal Xml As String, ByVal LocaleID As Integer)
        Sub OnCheckboxChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Checked As Boolean)
        Sub OnListOrComboSelectChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Selected As Integer, ByVal Value As String)
        Sub OnRadioGroupSelectChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Selected As Integer, ByVal Value As String)
        Sub OnTextboxContentChange(ByVal ControlID As Integer, ByVal Target As Object, ByVal Value As String)
        Sub OnPaneUpdateComplete(ByVal Document As Object)
    End Interface

End Namespace

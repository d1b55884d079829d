' Models one message tied to a model object, and optionally to one of its properties, and prepares
' it for the GUI. A message carries a type, class, number and up to four message variables. Text
' and Details resolve the message through QDgGlobal and fall back to the built-in R9E tables that
' the shared constructor fills once; Text then adds a type label in front, and Details wraps the
' result in an HTML heading. View picks the view of the owning element that should show the
' message: it prefers views visible in the given main form and ranks candidates by area type in
' ViewsSort. Key is built from the message fields plus the model object's key, and
' KeyChangedHandler re-raises that object's key changes as changes of message keys, while
' CorrectionCommands maps R9E numbers to a cached list of command names.
Imports System.Reflection
Imports System.Diagnostics
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.communication


Friend Class QDbMessage
    Inherits QDbModelBase

    ''' <summary>
    ''' Created by the shared constructor through the parameterless constructor, so it has text
    ''' "Messages", class R9E, number 0 and area type Message, and no model object.
    ''' </summary>
    Public Shared Root As QDbMessage
    ''' <summary>
    ''' Keyed by the message number padded to three digits, for example "004". Text consults it only
    ''' for class R9E. StringDictionary.Add throws on a duplicate key, so each number may be added
    ''' only once here or the type initializer fails.
    ''' </summary>
    Private Shared sDefaultMessage As System.Collections.Specialized.StringDictionary
    ''' <summary>
    ''' Uses the same padded-number keys and holds HTML long texts. Details shows them when no help
    ''' text is returned, and Text uses them to raise the documentation flag. It is filled with key
    ''' 995 only.
    ''' </summary>
    Private Shared sDefaultLongtext As System.Collections.Specialized.StringDictionary
    ''' <summary>
    ''' Long text of a message that has neither help text nor a default long text. Details puts
    ''' the heading in place of its &lt;BODY&gt; tag.
    ''' </summary>
    Private Const cDefaultMissing As String = "<BODY><P>No further information is available.</P></BODY>"

    Private mType As QDeMessageType
    ''' <summary>
    ''' Every constructor except the parameterless one overwrites this through Init. R9E is the only
    ''' class for which the built-in texts, long texts and correction commands apply.
    ''' </summary>
    Private mClass As String = "R9E"
    Private mNumber As Integer = 0
    Private mModelObject As QDbModelBase
    ''' <summary>
    ''' Raw message variables. The literal value "&lt;Replace&gt;" is a marker that the MsgV1 to
    ''' MsgV4 properties swap for the model object's text description.
    ''' </summary>
    Private mMsgV1 As String
    Private mMsgV2 As String
    Private mMsgV3 As String
    Private mMsgV4 As String
    ''' <summary>
    ''' An empty value makes every read of Text look the message up again; a non-empty value is
    ''' returned as it is, behind the type label.
    ''' </summary>
    Private mText As String
    ''' <summary>
    ''' Set by the string-number constructor and raised lazily by the Text getter; nothing in this
    ''' class ever resets it to False.
    ''' </summary>
    Private mDocuExists As Boolean
    ''' <summary>
    ''' Only stored and returned by ViewExists; no code in this class reads it.
    ''' </summary>
    Private mViewExists As Boolean
    Private mAreaType As QDeAreaType
    Private mDocuDisplayImmediately As Boolean
    Private mProperty As QDpPropertyBase
    ''' <summary>
    ''' Created on the first call of CorrectionCommands. It holds the inner command-name list for
    ''' this message, and the cached Static index in that method points into it.
    ''' </summary>
    Private mCorrectionCommands As ArrayList

    Shared Sub New()
        ' Root is created before the dictionaries are filled; this is harmless because the
        ' parameterless constructor does not read them.
        Root = New QDbMessage()

        sDefaultMessage = New System.Collections.Specialized.StringDictionary()
        ' The texts contain placeholders &1 to &4. Text passes the four message variables to
        ' QDgGlobal.TextMessage together with the chosen default text.
        sDefaultMessage.Add("001", "Local error check: Query '&1' is correct.")
        sDefaultMessage.Add("002", "Add a keyfigure to structure member '&2' in structure '&1'")
        sDefaultMessage.Add("003", "Restrict the characteristic '&1' in Filter, otherwise it will not be evaluated")
        sDefaultMessage.Add("004", "Characteristic '&2' used in '&1' is not found on server")
        sDefaultMessage.Add("005", "Please change the text of '&1', it represents the default text and is not descriptive")
        sDefaultMessage.Add("006", "Operation failed, no detailed error information from backend available")
        sDefaultMessage.Add("007", "Unexpected Error: &1 - &2")
        sDefaultMessage.Add("008", "Element '&1' contains no definition, please provide a valid definition")
        sDefaultMessage.Add("009", "Formula '&1' contains syntax errors")
        sDefaultMessage.Add("010", "Element '&1' is not a query")
        sDefaultMessage.Add("011", "Source variable is a hierarchy node variable")
        sDefaultMessage.Add("012", "Source variable is read only")
        sDefaultMessage.Add("013", "Source variable does not represent a single value")
        sDefaultMessage.Add("014", "Using of '&1' will lead to circular dependancy")
        sDefaultMessage.Add("015", "Condition '&1' is defined on a structure member that is always hidden")
        sDefaultMessage.Add("016", "No source specified for variable '&1'")
        sDefaultMessage.Add("017", "Variable '&1' does not exist, choose an other one")
        sDefaultMessage.Add("018", "Invalid characteristic reference '&1' in variable '&2'")
        sDefaultMessage.Add("019", "Incorrect attribute '&1' in variable '&2'")
        sDefaultMessage.Add("020", "Length of text input field must be between 1 and 32 for variable '&1'")
        sDefaultMessage.Add("021", "Component '&1' already exists, choose an other technical name")
        sDefaultMessage.Add("022", "No technical name set")
        sDefaultMessage.Add("023", "&1 '&2' is corrupt")
        sDefaultMessage.Add("024", "Ambiguous default values for &1 '&2'")
        sDefaultMessage.Add("025", "No or ambigous presentation hierarchy set for &1 '&2'")
        sDefaultMessage.Add("026", "Default values for &1 '&2' are not allowed for presentation hierarchy '&3'")
        sDefaultMessage.Add("027", "Only one key figure allowed in global filter")
        sDefaultMessage.Add("028", "All elements of structure '&1' are always hidden. Make at least one visible.")
        sDefaultMessage.Add("029", "No characteristics assigned for condition '&1'")
        sDefaultMessage.Add("030", "Invalid value '&1' for property '&2' of element '&3'")
        sDefaultMessage.Add("031", "Invalid characters used for technical name")
        sDefaultMessage.Add("032", "Initially structure '&1' will not be displayed in rows or columns")
        sDefaultMessage.Add("033", "&1 '&2' excludes hierarchy nodes. This not supported in &3")
        sDefaultMessage.Add("034", "Property &1 of &2 '&3' is not a number")
        sDefaultMessage.Add("035", "&1 is not a number")
        sDefaultMessage.Add("036", "Default text '&1' of &2 '&3' is longer than allowed")
        sDefaultMessage.Add("037", "Map Name of &1 '&2' has been changed. This might invalidate external accesses.")
        sDefaultMessage.Add("038", "&1 '&2' is defined or displayed on a structure member that is hidden")
        sDefaultMessage.Add("039", "Source '&1' for target '&2' is not an allowed variable")
        sDefaultMessage.Add("040", "&1 '&2' uses a new feature and is not editable with this version of Query Designer.")
        sDefaultMessage.Add("041", "&1 '&2' contains formulas using cell calculations and can not be saved as reusable.")
        sDefaultMessage.Add("042", "&1 '&2' contains formulas using cell calculations.")
        sDefaultMessage.Add("043", "Server error check: Query '&1' is correct.")
        sDefaultMessage.Add("044", "ComponentGet returned sy-subrc &1")
        sDefaultMessage.Add("045", "Error at serializing object &1 attribut &2")
        sDefaultMessage.Add("046", "Error at creating object &1")
        sDefaultMessage.Add("047", "&1 '&2' defined with incorrect values")
        sDefaultMessage.Add("048", "Could not get authority &1 for &2 '&3'")
        sDefaultMessage.Add("049", "&1 '&2' uses the obsolete setting calculation before aggregation")
        sDefaultMessage.Add("050", "&1 '&2' is used for two different characteristics")
        sDefaultMessage.Add("051", "Length of text input field must be between 1 and &1 for &2 '&3'")
        sDefaultMessage.Add("052", "&1 '&2' could not be loaded correctly and was removed from &3 '&4'")
        sDefaultMessage.Add("053", "&1 '&2' loaded with errors and was repaired during loading")
        sDefaultMessage.Add("054", "After saving &1 '&2' will not be editable with 3.x BEx Query Designer any more")
        sDefaultMessage.Add("055", "Variable '&1' does not exist, please check personalization variable in '&2'")
        sDefaultMessage.Add("056", "&1 '&2' uses the obsolete setting calculation before aggregation. This is not allowed for this formula.")
        sDefaultMessage.Add("057", "&1 '&2' was automatically repaired")
        sDefaultMessage.Add("058", "Default value of &1 '&2' is not numeric")
        sDefaultMessage.Add("059", "Duplicate technical name of &1 '&2' and &3 '&4'. This is not allowed")
        sDefaultMessage.Add("060", "Current Member Variable '&1' is not allowed in Filter")
        sDefaultMessage.Add("061", "Formula operation &1 is not correct (formula &2)")
        sDefaultMessage.Add("062", "Characteristic &1 must only exist once in exception aggregation")
        sDefaultMessage.Add("063", "&1 '&2' defined with missing value for 2nd structure")
        sDefaultMessage.Add("064", "Formula '&1' can't be edited because it's using a not supported operator")
        sDefaultMessage.Add("999", "Documentation or help could not be displayed")
        sDefaultMessage.Add("998", "The BW Server has deactivated this Query Designer version. Please use Query Designer 3.x.")
        sDefaultMessage.Add("997", "&1 '&2' successfully saved")
        sDefaultMessage.Add("996", "Change the generated technical name of '&1' before you save, it can't be changed after save")
        sDefaultMessage.Add("995", "Please backup all your 3.x queries first! Use report COMPONENT_BACKUP on backend. See note 884629 for further details!")
        sDefaultMessage.Add("994", "Add a keyfigure to restricted keyfigure '&1'")
        sDefaultMessage.Add("993", "Query Designer has to be restarted, you can't continue to work!")
        sDefaultMessage.Add("992", "'&1' is reusable, saving changes might have side effects on other queries")
        sDefaultMessage.Add("991", "Default values of Variable '&1' are not in allowed value range")
        sDefaultMessage.Add("990", "&1 '&2' has wrong coordinates and should be moved to help cells")
        sDefaultMessage.Add("989", "&1 '&2' has the same coordinates as cell '&3' and should be moved to help cells")
        sDefaultMessage.Add("988", "&1 '&2' has wrong coordinates and should be removed")
        sDefaultMessage.Add("987", "&1 '&2' has the same coordinates as cell '&3' and should be removed")
        sDefaultMessage.Add("986", "&1 '&2' had wrong coordinates and was moved to help cells during load")
        sDefaultMessage.Add("985", "&1 '&2' makes no sense as a help cell, please move it to any cell in the sheet")
        sDefaultMessage.Add("984", "&1 '&2' uses a new feature and will not be editable with older versions of Query Designer!")
        sDefaultMessage.Add("983", "Hierarchy '&1' for &2 '&3' does not exist, choose an other one")
        sDefaultMessage.Add("982", "&1 '&2' cannot be used in &3 '&4', you should remove it")
        sDefaultMessage.Add("981", "Text for &1 '&2' contains more than 60 characters an will be truncated druing save")
        sDefaultMessage.Add("980", "&1 '&2' was updated during load and should be saved!")
        sDefaultMessage.Add("979", "&1 '&2' was missing in structure, was added during load")
        sDefaultMessage.Add("978", "Load failed! Duplicate technical name '&1' found on server for '&2' and '&3'")
        sDefaultMessage.Add("976", "'&1' unnecessary because formula '&2' is not input enabled")
        sDefaultMessage.Add("975", "Formula '&1' cannot be input enabled, it is not invertable due to a cell reference")
        sDefaultMessage.Add("974", "'&1' unnecessary because &2 '&3' is not input enabled")
        sDefaultMessage.Add("973", "Formula '&1' cannot be input enabled, inverse formula for token '&2' is missing")
        sDefaultMessage.Add("972", "Formula '&1' cannot be input enabled, there are cell definitions in the same row/column")
        sDefaultMessage.Add("971", "'&1' uses its base value '&2' in the calculation, there are just rare cases where this is appropriate")
        sDefaultMessage.Add("970", "Formula '&1' cannot be input enabled, the operand '&2' contains cell definitions in the same row/column")
        sDefaultMessage.Add("969", "&1 '&2' has a different switch assigned as &3 '&4', this might lead to problems")
        sDefaultMessage.Add("968", "&1 '&2' is missing a switch like in &3 '&4', you have to correct this")
        sDefaultMessage.Add("967", "All members of structure '&1' are assigned to the same switch, query will fail if switch is not active!")
        sDefaultMessage.Add("966", "All members of structure '&1' are assigned to switches, query will fail if not at least one is active!")
        sDefaultMessage.Add("965", "Condition '&1' will be ignored in the MDX Access")
        sDefaultMessage.Add("964", "Local Calculation for &1 '&2' will be ignored in the MDX Access")
        sDefaultMessage.Add("963", "Zero-Suppression for query '&1' will be ignored in the MDX Access")
        sDefaultMessage.Add("962", "&1 '&2' located in Default Values will be ignored in the MDX Access")
        sDefaultMessage.Add("961", "Hierarchically display of rows will be ignored in the MDX Access")
        sDefaultMessage.Add("960", "Hierarchically display of columns will be ignored in the MDX Access")
        ' Added after the 9xx block; dictionary lookups do not depend on insertion order.
        sDefaultMessage.Add("065", "BEx Query Designer not supported in SAP BW/4HANA – use BW Modeling Tools")

        sDefaultLongtext = New System.Collections.Specialized.StringDictionary()
        ' This HTML starts with <BODY>, which Details relies on to insert its heading in front of
        ' the content.
        sDefaultLongtext.Add("995", "<BODY><P><STRONG>Please read note 884629 carefully, it contains the latest information about backing up and restoring 3.x queries!</STRONG></P><P>Queries created with Query Designer 3.x, but edited and saved with this version of Query Designer are converted automatically to a new format and can not be opened anymore with Query Designer 3.x!</P><P>Especially reusable objects within queries are converted, too! This means, that saving ONE specific query might invalidate the use of Query Designer 3.x for all queries which share this reusable object!</P><P>Because there is no way back from converted queries, we invented an infrastructure to backup and restore queries. We recommend to use this infrastructure before you start editing any 3.x query with this version of Query Designer! Use the ABAP program COMPONENT_BACKUP to backup all existing queries in your system. Use the ABAP program COMPONENT_RESTORE to restore specific queries or reusable query elements (structures, restricted or calculated keyfigures, variables) to their previous 3.x version.</P></BODY>")
    End Sub

    ''' <summary>
    ''' Init is not called, so pIconId keeps whatever the base class gives it. mType stays at the
    ''' enum's default value. Because mText is non-empty, Text never consults the tables for this
    ''' instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        mText = "Messages"
        AreaType = QDeAreaType.Message
    End Sub

    ''' <summary>
    ''' mType must be assigned before InitIconId runs, since the icon is chosen from MessageType.
    ''' AreaType goes through its property, which only stores the value.
    ''' </summary>
    Private Sub Init(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, ByVal iType As QDeMessageType, ByVal iClass As String, ByVal iNumber As Integer, _
        ByVal iMsgV1 As String, ByVal iMsgV2 As String, ByVal iMsgV3 As String, ByVal iMsgV4 As String)

        mType = iType
        mClass = iClass
        mNumber = iNumber
        mModelObject = iModelObject
        AreaType = iAreaType

        mMsgV1 = iMsgV1
        mMsgV2 = iMsgV2
        mMsgV3 = iMsgV3
        mMsgV4 = iMsgV4

        pIconId = InitIconId()
    End Sub


    ''' <summary>
    ''' Fixes the message class to R9E, so the built-in tables and correction commands apply.
    ''' </summary>
    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, ByVal iType As QDeMessageType, ByVal iNumber As Integer, _
        Optional ByVal iMsgV1 As String = "", Optional ByVal iMsgV2 As String = "", Optional ByVal iMsgV3 As String = "", Optional ByVal iMsgV4 As String = "")

        Init(iModelObject, iAreaType, iType, "R9E", iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
    End Sub

    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, ByVal iType As QDeMessageType, ByVal iClass As String, ByVal iNumber As Integer, _
        Optional ByVal iMsgV1 As String = "", Optional ByVal iMsgV2 As String = "", Optional ByVal iMsgV3 As String = "", Optional ByVal iMsgV4 As String = "")

        Init(iModelObject, iAreaType, iType, iClass, iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
    End Sub

    ''' <summary>
    ''' Takes the number as a string and converts it with CInt, so "12" becomes 12 and a non-numeric
    ''' string throws an InvalidCastException.
    ''' </summary>
    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, ByVal iType As QDeMessageType, ByVal iClass As String, ByVal iNumber As String, _
        Optional ByVal iText As String = "", Optional ByVal iDocuExists As Boolean = False, _
        Optional ByVal iMsgV1 As String = "", Optional ByVal iMsgV2 As String = "", Optional ByVal iMsgV3 As String = "", Optional ByVal iMsgV4 As String = "")

        Init(iModelObject, iAreaType, iType, iClass, CInt(iNumber), iMsgV1, iMsgV2, iMsgV3, iMsgV4)

        ' Assigned after Init on purpose. A non-empty iText bypasses every lookup in Text, and
        ' iDocuExists seeds the documentation flag, which Text can then only raise.
        mText = iText
        mDocuExists = iDocuExists
    End Sub

    ''' <summary>
    ''' Same as the R9E constructor, but also records a property. KeyCalculate appends that
    ''' property's name, so messages for different properties of one object get distinct keys.
    ''' </summary>
    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iProperty As QDpPropertyBase, ByVal iAreaType As QDeAreaType, ByVal iType As QDeMessageType, ByVal iNumber As Integer, _
        Optional ByVal iMsgV1 As String = "", Optional ByVal iMsgV2 As String = "", Optional ByVal iMsgV3 As String = "", Optional ByVal iMsgV4 As String = "")

        Init(iModelObject, iAreaType, iType, "R9E", iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)

        mProperty = iProperty
    End Sub


    Public Property Name() As String
        Get
            ' Combines the type prefix from QDgEnum.ToAbap, the number padded to three digits and
            ' the class in parentheses. With prefix P, number 4 and class R9E the result is
            ' "P004(R9E)".
            Return String.Format("{0}{1:000}({2})", QDgEnum.ToAbap(mType), mNumber, mClass)
        End Get
        Set(ByVal Value As String)
            ' The name is derived and the value is ignored; setting it only reports a debug
            ' failure.
            log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Name cannot be set", "")
        End Set
    End Property

    Public ReadOnly Property MessageType() As QDeMessageType
        Get
            MessageType = mType
        End Get
    End Property

    Public ReadOnly Property [Class]() As String
        Get
            Return mClass
        End Get
    End Property

    Public ReadOnly Property Number() As Integer
        Get
            Return mNumber
        End Get
    End Property

    Public ReadOnly Property ModelObject() As QDbModelBase
        Get
            Return mModelObject
        End Get
    End Property

    Public Property ViewExists() As Boolean
        Get
            Return mViewExists
        End Get
        Set(ByVal Value As Boolean)
            mViewExists = Value
        End Set
    End Property

    Public ReadOnly Property MsgV1() As String
        Get
            MsgV1 = mMsgV1
            ' Resolves the "<Replace>" marker lazily on each read, so later changes to the
            ' object's description show up. This needs a model object; with Nothing the call
            ' throws a NullReferenceException. The same rule holds for MsgV2 to MsgV4.
            If MsgV1 = "<Replace>" Then
                MsgV1 = ModelObject.Description(QDeDescriptionType.Text)
            End If
        End Get
    End Property

    Public ReadOnly Property MsgV2() As String
        Get
            MsgV2 = mMsgV2
            If MsgV2 = "<Replace>" Then
                MsgV2 = ModelObject.Description(QDeDescriptionType.Text)
            End If
        End Get
    End Property

    Public ReadOnly Property MsgV3() As String
        Get
            MsgV3 = mMsgV3
            If MsgV3 = "<Replace>" Then
                MsgV3 = ModelObject.Description(QDeDescriptionType.Text)
            End If
        End Get
    End Property

    Public ReadOnly Property MsgV4() As String
        Get
            MsgV4 = mMsgV4
            If MsgV4 = "<Replace>" Then
                MsgV4 = ModelObject.Description(QDeDescriptionType.Text)
            End If
        End Get
    End Property

    Public Property Text() As String
        Get
            Dim Key As String
            Dim Value As String = ""

            If mText = "" Then
                ' Pads with the character '0': number 7 gives "007". Numbers of three or more
                ' digits stay unchanged, for example 995 or 1234.
                Key = Number.ToString().PadLeft(3, Chr(Asc("0")))
                ' A default text only exists for class R9E. For any other class, Value stays empty
                ' when it is passed to QDgGlobal.TextMessage.
                If [Class] = "R9E" AndAlso sDefaultMessage.ContainsKey(Key) Then 'search for overloaded default text
                    Value = sDefaultMessage(Key)
                End If

                ' Assigning to Text inside the getter sets the return value; it does not call the
                ' setter, so mText stays empty and the lookup repeats on the next read.
                Text = QDgGlobal.TextMessage([Class], Number, Value, mDocuExists, MsgV1, MsgV2, MsgV3, MsgV4)
                ' Documentation is only ever raised here, never cleared. It becomes true when a
                ' built-in long text exists for the key, which currently means number 995 of class R9E only.
                ' DocuExistis reflects this only after Text has been read once.
                If mDocuExists = False Then
                    mDocuExists = [Class] = "R9E" AndAlso sDefaultLongtext.ContainsKey(Key)
                End If
            Else
                Text = mText
            End If

            ' This is the last resort when neither mText nor the lookup yields anything. Class
            ' "ABC" with number 4 becomes "ABC 004".
            If Text = "" Then
                Text = String.Format("{0} {1:000}", [Class], Number)
            End If

            ' The type label goes in front last, so every path gets it; for example an error reads
            ' "Error: " followed by the message text.
            Text = TypeText() & Text
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property

    Public ReadOnly Property DocuExistis() As Boolean
        Get
            Return mDocuExists
        End Get
    End Property

    Public Property AreaType() As QDeAreaType
        Get
            Return mAreaType
        End Get
        Set(ByVal Value As QDeAreaType)
            mAreaType = Value
        End Set
    End Property

    Public Property DocuDisplayImmediately() As Boolean
        Get
            Return mDocuDisplayImmediately
        End Get
        Set(ByVal Value As Boolean)
            mDocuDisplayImmediately = Value
        End Set
    End Property

    Public ReadOnly Property [Property]() As QDpPropertyBase
        Get
            Return mProperty
        End Get
    End Property

    ''' <summary>
    ''' Builds an HTML page for the message. It takes the long text from QDgGlobal.TextMessageLong,
    ''' or else the built-in long text, or else cDefaultMissing, and puts a heading with Text and
    ''' Name where the &lt;BODY&gt; tag was.
    ''' </summary>
    Public Function Details() As String
        Dim Value As String
        Dim Key As String

        ' The raw variables are passed here, not the MsgV properties, so a "<Replace>" marker
        ' reaches TextMessageLong unresolved.
        Value = QDgGlobal.TextMessageLong([Class], Number, "", mMsgV1, mMsgV2, mMsgV3, mMsgV4)

        ' Reading Text here can also raise mDocuExists as a side effect. The header string itself
        ' starts with a meta tag and <BODY>.
        Details = String.Format("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><BODY><h3>  {0} [{1}]</h3>", Text, Name)

        If Value = "" Then 'no htmlhelp, search for default text
            Key = Number.ToString().PadLeft(3, Chr(Asc("0")))
            ' Only R9E number 995 finds a built-in long text. Every other number falls through to
            ' cDefaultMissing.
            If [Class] = "R9E" AndAlso sDefaultLongtext.ContainsKey(Key) Then
                Value = sDefaultLongtext(Key)
            Else
                Value = cDefaultMissing 'no info available
            End If
        End If

        'cut off the head of the last information and replace the head with head + message title
        Value = Value.Replace("<BODY>", Details)

        ' Because the inserted header contains its own <BODY>, the page keeps exactly one BODY tag
        ' followed by the heading. A long text without a <BODY> tag is returned without the
        ' heading.
        Details = Value
    End Function

    ''' <summary>
    ''' Returns Nothing unless the model object is a QDbElement and that element reports at least
    ''' one message view. iForm may be Nothing, or another form type, in which case the step that
    ''' prefers visible views is skipped.
    ''' </summary>
    Public Function View(ByVal iForm As QDfForm) As IQDView
        Dim AllViews As QDcView
        Dim AreaType As QDeAreaType
        Dim Element As QDbElement
        Dim AreaViews As QDcView
        Dim BestView As IQDView = Nothing

        AllViews = New QDcView(QDgGlobal.DisplayClassAndMethod)

        If TypeOf ModelObject Is QDbElement Then
            Element = CType(ModelObject, QDbElement)

            AreaViews = Element.FindMessageViews()

            'First search if form shows a view which contains message
            If TypeOf iForm Is QDfMain Then 'iform  = nothing for model form
                ' Iterates over a snapshot from ToArray, so removing entries from AreaViews inside
                ' the loop does not disturb the enumeration.
                For Each MessageView As IQDView In AreaViews.ToArray()
                    Dim fo As QDfMain = CType(iForm, QDfMain)
                    AreaType = MessageView.DisplayContext.AreaType
                    ' Views whose area type is visible in the main form move from AreaViews to
                    ' AllViews. AreaViews then keeps only the views the form does not show.
                    If fo.ViewVisible(AreaType) Then 'views in current form
                        AllViews.Add(MessageView, True)
                        AreaViews.Remove(MessageView)
                    End If
                Next
                ' Given at least one view, ViewsSort always returns one, because any first view it
                ' sees is taken in some branch; so a non-empty AllViews settles the result here.
                If AllViews.Count > 0 Then
                    BestView = ViewsSort(AllViews)
                End If
            End If

            'if no form - or views in forms - contain message: search all views
            If (AreaViews.Count > 0) AndAlso (BestView Is Nothing) Then
                ' Reached only when no view visible in the form was found; the choice is then made
                ' among the remaining, non-visible views.
                BestView = ViewsSort(AreaViews)
            End If
        End If

        View = BestView
    End Function

    ''' <summary>
    ''' Returns the names of the correction commands offered for this message. Only R9E numbers are
    ''' matched; any other class leaves E at 0 and lands in Case Else, which yields an empty list.
    ''' The list is built on the first call and the same ArrayList object is returned afterwards, so
    ''' a caller that changes it changes it for later calls on this message too.
    ''' </summary>
    Public Function CorrectionCommands() As ArrayList
        Dim iCommand As Integer
        Dim E As Integer

        If mCorrectionCommands Is Nothing Then
            mCorrectionCommands = New ArrayList()
        End If

        If [Class] = "R9E" Then
            E = Number
        End If

        Select Case E
            Case 2
                ' A Static local in an instance method is kept per instance. This index therefore
                ' caches the position of this message's list in mCorrectionCommands, so the list
                ' is added only once. The same pattern repeats for every case below.
                Static sIndex2 As Integer = -1
                If sIndex2 < 0 Then
                    ' For R9E number 2 the result is the list ["EditElement",
                    ' "RemoveModelObject"]; the order of names is kept as passed.
                    sIndex2 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex2

            Case 3
                Static sIndex3 As Integer = -1
                If sIndex3 < 0 Then
                    sIndex3 = mCorrectionCommands.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If

                iCommand = sIndex3

            Case 4
                Static sIndex4 As Integer = -1
                If sIndex4 < 0 Then
                    sIndex4 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex4

            Case 8
                Static sIndex8 As Integer = -1
                If sIndex8 < 0 Then
                    sIndex8 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex8

            Case 9
                Static sIndex9 As Integer = -1
                If sIndex9 < 0 Then
                    sIndex9 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex9

            Case 14
                Static sIndex14 As Integer = -1
                If sIndex14 < 0 Then
                    sIndex14 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex14

            Case 15
                Static sIndex15 As Integer = -1
                If sIndex15 < 0 Then
                    sIndex15 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex15

            Case 16
                Static sIndex16 As Integer = -1
                If sIndex16 < 0 Then
                    sIndex16 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex16

            Case 17
                Static sIndex17 As Integer = -1
                If sIndex17 < 0 Then
                    sIndex17 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex17

            Case 18
                Static sIndex18 As Integer = -1
                If sIndex18 < 0 Then
                    sIndex18 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex18

            Case 19
                Static sIndex19 As Integer = -1
                If sIndex19 < 0 Then
                    sIndex19 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex19

            Case 20
                Static sIndex20 As Integer = -1
                If sIndex20 < 0 Then
                    sIndex20 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex20

            Case 21
                Static sIndex21 As Integer = -1
                If sIndex21 < 0 Then
                    sIndex21 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex21

            Case 22
                Static sIndex22 As Integer = -1
                If sIndex22 < 0 Then
                    sIndex22 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex22

            Case 23
                Static sIndex23 As Integer = -1
                If sIndex23 < 0 Then
                    sIndex23 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex23

            Case 24
                Static sIndex24 As Integer = -1
                If sIndex24 < 0 Then
                    sIndex24 = mCorrectionCommands.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If

                iCommand = sIndex24

            Case 25
                Static sIndex25 As Integer = -1
                If sIndex25 < 0 Then
                    sIndex25 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex25

            Case 26
                Static sIndex26 As Integer = -1
                If sIndex26 < 0 Then
                    sIndex26 = mCorrectionCommands.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If

                iCommand = sIndex26

            Case 27
                Static sIndex27 As Integer = -1
                If sIndex27 < 0 Then
                    sIndex27 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex27

            Case 29
                Static sIndex29 As Integer = -1
                If sIndex29 < 0 Then
                    sIndex29 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex29

            Case 30
                Static sIndex30 As Integer = -1
                If sIndex30 < 0 Then
                    sIndex30 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex30

            Case 33
                Static sIndex33 As Integer = -1
                If sIndex33 < 0 Then
                    sIndex33 = mCorrectionCommands.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If

                iCommand = sIndex33

            Case 34
                Static sIndex34 As Integer = -1
                If sIndex34 < 0 Then
                    sIndex34 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex34

            Case 36
                Static sIndex36 As Integer = -1
                If sIndex36 < 0 Then
                    sIndex36 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex36

            Case 37
                Static sIndex37 As Integer = -1
                If sIndex37 < 0 Then
                    sIndex37 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex37

            Case 38
                Static sIndex38 As Integer = -1
                If sIndex38 < 0 Then
                    sIndex38 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex38

            Case 44
                Static sIndex44 As Integer = -1
                If sIndex44 < 0 Then
                    sIndex44 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex44

            Case 49
                Static sIndex49 As Integer = -1
                If sIndex49 < 0 Then
                    sIndex49 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex49

            Case 50
                Static sIndex50 As Integer = -1
                If sIndex50 < 0 Then
                    sIndex50 = mCorrectionCommands.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If

                iCommand = sIndex50

            Case 53
                'save, but discard and keep in mind changes
                Static sIndex53 As Integer = -1
                If sIndex53 < 0 Then
                    sIndex53 = mCorrectionCommands.Add(CorrectionCreate("SaveQuery", "RemoveModelObject"))
                End If

                iCommand = sIndex53

            Case 56
                Static sIndex56 As Integer = -1
                If sIndex56 < 0 Then
                    sIndex56 = mCorrectionCommands.Add(CorrectionCreate("EditElement"))
                End If

                iCommand = sIndex56

            Case 996
                Static sIndex996 As Integer = -1
                If sIndex996 < 0 Then
                    sIndex996 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex996

            Case 994
                Static sIndex994 As Integer = -1
                If sIndex994 < 0 Then
                    sIndex994 = mCorrectionCommands.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If

                iCommand = sIndex994

            Case 990
                Static sIndex990 As Integer = -1
                If sIndex990 < 0 Then
                    sIndex990 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex990

            Case 989
                Static sIndex989 As Integer = -1
                If sIndex989 < 0 Then
                    sIndex989 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex989

            Case 988
                Static sIndex988 As Integer = -1
                If sIndex988 < 0 Then
                    sIndex988 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex988

            Case 987
                Static sIndex987 As Integer = -1
                If sIndex987 < 0 Then
                    sIndex987 = mCorrectionCommands.Add(CorrectionCreate("RemoveModelObject"))
                End If

                iCommand = sIndex987

            Case Else
                ' Covers number 0, class numbers other than R9E, and every R9E number without a
                ' case, for example 1 or 997. They get an empty list, which is still cached.
                Static sIndexNotImplemented As Integer = -1
                If sIndexNotImplemented < 0 Then
                    sIndexNotImplemented = mCorrectionCommands.Add(New ArrayList())
                End If

                iCommand = sIndexNotImplemented
        End Select

        ' ArrayList.Add returned the position of the inner list, and that position is used here to
        ' return it.
        CorrectionCommands = CType(mCorrectionCommands(iCommand), ArrayList)
    End Function

    ''' <summary>
    ''' Picks one view by area-type rank: row, column or aggregated 100; cell areas 80; filter areas
    ''' 75 or 70; InfoProvider 10; anything else only while nothing ranked has been chosen yet. The
    ''' strict less-than tests keep the first view found at a given rank.
    ''' </summary>
    Private Function ViewsSort(ByVal iViews As QDcView) As IQDView
        Dim View As IQDView
        Dim AreaType As QDeAreaType
        Dim Priority As Integer
        Dim ViewSortest As IQDView = Nothing

        For Each View In iViews
            AreaType = View.DisplayContext.AreaType

            Select Case AreaType
                ' Once a view with priority 100 is chosen, later views of rank 80, 70 or 10 cannot
                ' replace it.
                Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated
                    If Priority < 100 Then
                        Priority = 100
                        ViewSortest = View
                    End If

                Case QDeAreaType.CellNormal, QDeAreaType.Flat, QDeAreaType.CellExternal
                    If Priority < 80 Then
                        Priority = 80
                        ViewSortest = View
                    End If
                Case QDeAreaType.FilterSpace, QDeAreaType.FilterState, QDeAreaType.Filter
                    ' When a filter area matches the message's own AreaType, the view is taken
                    ' without comparing priorities. For views [Column, Filter] with AreaType
                    ' Filter the result is the Filter view, and later views then compete against
                    ' 75.
                    If AreaType = Me.AreaType Then 'case element is view
                        Priority = 75
                        ViewSortest = View

                    ElseIf Priority < 70 Then 'case element is used in view
                        Priority = 70
                        ViewSortest = View
                    End If
                Case QDeAreaType.InfoProvider
                    If Priority < 10 Then
                        Priority = 10
                        ViewSortest = View
                    End If
                Case Else
                    ' While Priority is still 0, each unranked view replaces the one before, so
                    ' among only unranked views the last one wins.
                    If Priority = 0 Then
                        ViewSortest = View
                    End If
            End Select
        Next

        ViewsSort = ViewSortest
    End Function

    Private Function CorrectionCreate(ByVal ParamArray iCommandName() As String) As ArrayList
        ' Copies the given names in order into a new list, so each case gets its own list object.
        CorrectionCreate = New ArrayList()
        CorrectionCreate.AddRange(iCommandName)
    End Function

    ''' <summary>
    ''' Returns the localized label from QDgGlobal.TextPool with a trailing space, or an empty
    ''' string for Success or any other type that has no case here.
    ''' </summary>
    Private Function TypeText() As String
        Dim Value As String = ""

        Select Case MessageType
            Case QDeMessageType.Abort
                Value = QDgGlobal.TextPool("085", "Fatal:")
            Case QDeMessageType.Error
                Value = QDgGlobal.TextPool("086", "Error:")
            Case QDeMessageType.Information
                Value = QDgGlobal.TextPool("087", "Info:")
            Case QDeMessageType.Warning
                Value = QDgGlobal.TextPool("088", "Warning:")
        End Select

        ' The space is added only when a label exists, so a Success message's text has no leading
        ' space.
        If Value.Length > 0 Then
            Value += " "
        End If

        TypeText = Value
    End Function

    ''' <summary>
    ''' The icon follows the message type. Any type without a case here leaves the result at 0, the
    ''' default for Integer.
    ''' </summary>
    Private Function InitIconId() As Integer
        Select Case MessageType
            Case QDeMessageType.Abort
                InitIconId = QDgConstants.IconId.MessageAbort
            Case QDeMessageType.Error
                InitIconId = QDgConstants.IconId.MessageError
            Case QDeMessageType.Information
                InitIconId = QDgConstants.IconId.MessageInformation
            Case QDeMessageType.Success
                InitIconId = QDgConstants.IconId.MessageSuccess
            Case QDeMessageType.Warning
                InitIconId = QDgConstants.IconId.MessageWarning
        End Select
    End Function

    'needs overriding because the Gui element needs a single Name & Text
    'Handling of multiple messages in GUI need to be done with additional message model element
    Public Overrides Property Key() As String
        Get
            Dim ModelKey As String = ""

            'message needs an own key because message only exists once in an area in the view
            'This has the advantage, that the correction commands created in the message are only used once
            'in the context of the view
            If ModelObject IsNot Nothing Then
                ' A message without a model object uses an empty model key, so the key then
                ' depends on the message fields alone.
                ModelKey = ModelObject.Key
            End If

            Key = KeyCalculate(ModelKey)
        End Get
        Set(ByVal Value As String)
            log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Key cannot be changed", "")
        End Set
    End Property

    Private Function KeyCalculate(ByVal iModelKey As String) As String
        ' Concatenates the type prefix, class, number, area type name and the resolved message
        ' variables without separators. Type prefix P, class R9E, number 4, area Row and variable
        ' "Q1" with model key "K" give "PR9E4RowQ1K". The number is not padded here.
        KeyCalculate = QDgEnum.ToAbap(mType) & mClass & Number & AreaType.ToString()
        KeyCalculate += MsgV1 & MsgV2 & MsgV3 & MsgV4

        'all properties with same message get the same view
        If [Property] Is Nothing Then
            KeyCalculate += iModelKey
        Else
            ' The property name is appended after the model key, so two messages that differ only
            ' in their property get different keys.
            KeyCalculate += iModelKey & [Property].Name
        End If
    End Function

    ''' <summary>
    ''' Translates a key change of the model object into a key change of this message. Both keys are
    ''' rebuilt from the current message fields, and only the model-key part differs between them.
    ''' </summary>
    Public Sub KeyChangedHandler(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs)
        Dim OldKey As String
        Dim NewKey As String

        OldKey = KeyCalculate(iEventArgs.OldKey)
        NewKey = KeyCalculate(iEventArgs.NewKey)

        OnKeyChanged(New QDaKeyChangedEventArgs(OldKey, NewKey))
    End Sub

    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            ' Returns Nothing; the message declares no dependents through this collection.
            Return Nothing
        End Get
    End Property

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        'define content of context menu and disabled commands (sets with or)
        cPopupMenu = cPopupMenu Or QDePopupMenu.Message

        ' The Message flag is ORed in before the base class adds its own entries to the menu.
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        'activ, inactiv or not allowed commands are defined (sets with and)
        If TypeOf iCommand Is QDbCommandChangeEditDisplay Then
            ' QDbCommandChangeEditDisplay is reported as not allowed for messages; every other
            ' command type is passed through as allowed, and ToCommandAllowed combines that with
            ' cResult.
            ToCommandAllowed(False, cResult) 'can be executed against interface execution
        Else
            ToCommandAllowed(True, cResult) 'can be executed against interface execution
        End If
    End Sub

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        'ToDisplayHeader is called the first time when the view is received from core. The header is stored in the viewcollection
        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        ' Name and Text are derived on each call, so the view gets the current type label and the
        ' resolved variables.
        cView.Name = Name

        ' In debug builds the view key is appended to the text, so messages with equal text can
        ' still be told apart.
        If QDgConstants.InstanceDebug Then
            cView.Text = Text & "-" & cView.Key
        Else
            cView.Text = Text
        End If
    End Function

    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        ' Always returns False, whatever the displayable object or area type.
        IsMultiSelectAllowed = False 'Print-commands works only with one object
    End Function

    Public Overrides ReadOnly Property _Debug() As String
        Get
            ' Shows Name and Text, so reading it can also raise the documentation flag through the
            ' Text getter.
            Return String.Format("MSG {0}: {1}", Name, Text)
        End Get
    End Property

End Class

Option Explicit On
Option Strict On
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.usrexit

Partial Friend Class QDbMessage
    Inherits QDbModelBase

    ''' <summary>
    ''' Represents one check message about a model object: its type, message class, number, area
    ''' type, up to four message values and an optional property. Text and Details turn these into
    ''' display strings, using shared default tables keyed by the three-digit number when no
    ''' explicit text is given. Key combines the same values with the model object's key, and
    ''' KeyChangedHandler passes the model object's key changes on under the message's own key. View
    ''' and CorrectionCommands tell callers where to show the message and which correction commands
    ''' to offer. Every constructor except the parameterless one goes through Init, and Root is a
    ''' shared instance built by the parameterless one.
    ''' </summary>
    Shared Shadows Root As New QDbMessage
    ''' <summary>
    ''' Keys are three-digit, zero-padded message numbers of class R9E. The &amp;1 to &amp;4 markers
    ''' are passed with MsgV1 to MsgV4 to TextMessage.
    ''' </summary>
    Private Shared sDefaultMessage As Specialized.StringDictionary
    ''' <summary>
    ''' Same keys as sDefaultMessage. An entry here also makes the documentation flag True once Text
    ''' is read.
    ''' </summary>
    Private Shared sDefaultLongtext As Specialized.StringDictionary

    ''' <summary>
    ''' Runs once before the class is first used. A duplicate key makes Add throw, and the type then
    ''' fails to initialise. The order of entries does not matter for lookup, so "065" may sit at
    ''' the end.
    ''' </summary>
    Shared Sub New()
        ' Built once for all instances and only read afterwards. In Text the matching entry is
        ' passed to TextMessage as the fallback text, so it matters only when that call has no
        ' better text of its own.
        sDefaultMessage = New Specialized.StringDictionary
        ' Numbers without an entry, such as 100, leave the fallback empty in Text, and the message
        ' then shows only its type prefix and "class number" unless TextMessage supplies a text.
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
        sDefaultMessage.Add("065", "BEx Query Designer not supported in SAP BW/4HANA – use BW Modeling Tools")

        ' Holds a single entry, for 995, which pairs with the 995 short text above. Details uses
        ' it only when TextMessageLong returns an empty string for that number.
        sDefaultLongtext = New Specialized.StringDictionary
        ' Keep the "<BODY>" tag: Details swaps it for the heading that shows the message text and
        ' name.
        sDefaultLongtext.Add("995", "<BODY><P><STRONG>Please read note 884629 carefully, it contains the latest information about backing up and restoring 3.x queries!</STRONG></P><P>Queries created with Query Designer 3.x, but edited and saved with this version of Query Designer are converted automatically to a new format and can not be opened anymore with Query Designer 3.x!</P><P>Especially reusable objects within queries are converted, too! This means, that saving ONE specific query might invalidate the use of Query Designer 3.x for all queries which share this reusable object!</P><P>Because there is no way back from converted queries, we invented an infrastructure to backup and restore queries. We recommend to use this infrastructure before you start editing any 3.x query with this version of Query Designer! Use the ABAP program COMPONENT_BACKUP to backup all existing queries in your system. Use the ABAP program COMPONENT_RESTORE to restore specific queries or reusable query elements (structures, restricted or calculated keyfigures, variables) to their previous 3.x version.</P></BODY>")

    End Sub

    ''' <summary>
    ''' Used for Root. It sets no model object, type, values or property, so Key uses an empty model
    ''' part and the unset values add nothing to the key.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mClass = "R9E"
        mNumber = 0
        ' A non-empty mText makes Text skip the default lookup, so this instance shows the type
        ' prefix followed by this fixed text.
        mText = "Messages"
        ' Set through the property, which stores the value in mAreaType.
        AreaType = QDeAreaType.Message
    End Sub

    ''' <summary>
    ''' The icon is computed last because InitIconId reads MessageType, which must already hold
    ''' iType.
    ''' </summary>
    Private Sub Init(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType,
            ByVal iType As QDeMessageType,
            ByVal iClass As String, ByVal iNumber As Integer, _
            ByVal iMsgV1 As String, ByVal iMsgV2 As String, ByVal iMsgV3 As String, ByVal iMsgV4 As String)
        ' Each constructor that takes a model object calls Init, so they all store these fields
        ' the same way. mText, mDocuExists and mProperty are not touched here and keep whatever
        ' the calling constructor sets after Init returns.
        mType = iType
        mClass = iClass
        mNumber = iNumber
        ' May be Nothing. Key copes with that, but MsgV1 to MsgV4 need a model object as soon as a
        ' value is "<Replace>".
        mModelObject = iModelObject
        AreaType = iAreaType
        mMsgV1 = iMsgV1
        mMsgV2 = iMsgV2
        mMsgV3 = iMsgV3
        mMsgV4 = iMsgV4
        ' The icon is fixed here. Changing the type later would not update it.
        pIconId = InitIconId()
    End Sub

    ''' <summary>
    ''' Fixes the class to R9E, so the number is used both for the default text lookup and for
    ''' CorrectionCommands. Optional values default to "", which is never "&lt;Replace&gt;" and adds
    ''' nothing to the key.
    ''' </summary>
    Public Sub New( _
            ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, _
            ByVal iType As QDeMessageType, _
            ByVal iNumber As Integer, _
            Optional ByVal iMsgV1 As String = "", _
            Optional ByVal iMsgV2 As String = "", _
            Optional ByVal iMsgV3 As String = "", _
            Optional ByVal iMsgV4 As String = "")
        MyBase.New()
        ' Init overwrites both fields immediately with the class and number passed to it.
        mClass = "R9E"
        mNumber = 0
        Init(iModelObject, iAreaType, iType, "R9E", iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
    End Sub
    ''' <summary>
    ''' With a class other than R9E the message still gets a Name and Key, but CorrectionCommands
    ''' returns the empty list. Text still looks up the default table by number alone, so a number
    ''' that has an entry there passes that text to TextMessage as the fallback, whatever the class.
    ''' </summary>
    Public Sub New( _
            ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, _
            ByVal iType As QDeMessageType, _
            ByVal iClass As String, ByVal iNumber As Integer, _
            Optional ByVal iMsgV1 As String = "", _
            Optional ByVal iMsgV2 As String = "", _
            Optional ByVal iMsgV3 As String = "", _
            Optional ByVal iMsgV4 As String = "")
        MyBase.New()
        mClass = "R9E"
        mNumber = 0
        Init(iModelObject, iAreaType, iType, iClass, iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
    End Sub

    'for check of data model (Anforderungsanalyse)
    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iAreaType As QDeAreaType, _
        ByVal iType As QDeMessageType, _
        ByVal iClass As String, ByVal iNumber As String, Optional ByVal iText As String = "", _
         Optional ByVal iDocuExists As Boolean = False, _
        Optional ByVal iMsgV1 As String = "", _
        Optional ByVal iMsgV2 As String = "", _
        Optional ByVal iMsgV3 As String = "", _
        Optional ByVal iMsgV4 As String = "")

        ' Takes the number as text and may also supply the message text and documentation flag
        ' directly, e.g. iNumber "017" is stored as 17 and Name shows it as 017 again.
        MyBase.New()
        mClass = "R9E"
        mNumber = 0
        ' CInt throws when iNumber is not numeric, including "".
        Init(iModelObject, iAreaType, iType, iClass, CInt(iNumber), iMsgV1, iMsgV2, iMsgV3, iMsgV4)
        ' Set after Init so that a non-empty iText replaces the default text lookup in Text.
        mText = iText
        ' When iText is non-empty, Text returns it without calling TextMessage or the long-text
        ' check, so this flag stays as given unless it is changed later.
        mDocuExists = iDocuExists
    End Sub
    ''' <summary>
    ''' Same as the integer R9E constructor, but ties the message to one property of the model
    ''' object.
    ''' </summary>
    Public Sub New(ByVal iModelObject As QDbModelBase, ByVal iProperty As QDpPropertyBase, ByVal iAreaType As QDeAreaType, _
            ByVal iType As QDeMessageType, _
            ByVal iNumber As Integer, _
            Optional ByVal iMsgV1 As String = "", _
            Optional ByVal iMsgV2 As String = "", _
            Optional ByVal iMsgV3 As String = "", _
            Optional ByVal iMsgV4 As String = "")
        MyBase.New()
        mClass = "R9E"
        mNumber = 0
        Init(iModelObject, iAreaType, iType, "R9E", iNumber, iMsgV1, iMsgV2, iMsgV3, iMsgV4)
        ' Set after Init. A property makes its name part of the key, so messages on different
        ' properties of one object stay apart.
        mProperty = iProperty
    End Sub

#Region "IQDCollectionEntry"
    ''' <summary>
    ''' Used as the view name in ToDisplayHeader, in the Details heading and in _Debug. It holds
    ''' neither the values, the area nor the model object, so different messages can share a Name
    ''' while their Keys differ.
    ''' </summary>
    Public Property Name() As String
        Get
            ' Type, three-digit number and class, e.g. number 7 of class R9E gives
            ' "<type>007(R9E)".
            Return String.Format("{0}{1:000}({2})", QDgEnum.ToAbap(mType), mNumber, mClass)
        End Get
        Set(ByVal iValue As String)
            ' Name is derived. A set only logs and leaves it unchanged.
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Name cannot be set", "")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Read by TypeText and InitIconId. There is no setter, so the type chosen at construction
    ''' decides both the prefix and the icon.
    ''' </summary>
    Public ReadOnly Property MessageType() As QDeMessageType
        Get
            Return mType
        End Get
    End Property

    ''' <summary>
    ''' Brackets are needed because Class is a keyword. For messages built with the R9E constructors
    ''' it returns "R9E".
    ''' </summary>
    Public ReadOnly Property [Class]() As String
        Get
            Return mClass
        End Get
    End Property


    ''' <summary>
    ''' The stored integer number. Text and Details pad it to three digits to find the default
    ''' entries, and CorrectionCommands selects its case by it.
    ''' </summary>
    Public ReadOnly Property Number() As Integer
        Get
            Return mNumber
        End Get
    End Property


    ''' <summary>
    ''' Nothing for Root. View returns Nothing unless this object is a QDbElement, and Key treats
    ''' Nothing as an empty model key.
    ''' </summary>
    Public ReadOnly Property ModelObject() As QDbModelBase
        Get
            Return mModelObject
        End Get
    End Property

    ''' <summary>
    ''' Plain stored flag. Setting it has no other effect in this class.
    ''' </summary>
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
            Dim R As String = mMsgV1
            ' An exact "<Replace>" value is swapped for the model object's text each time it is
            ' read, so it follows renames. This needs a model object, which the parameterless
            ' constructor does not set.
            If R = "<Replace>" Then
                R = ModelObject.Description(QDeDescriptionType.Text)
            End If
            Return R
        End Get
    End Property

    ''' <summary>
    ''' Same "&lt;Replace&gt;" substitution as MsgV1, for the second value. Text and KeyCalculate
    ''' read these properties, while Details reads the raw fields.
    ''' </summary>
    Public ReadOnly Property MsgV2() As String
        Get
            Dim R As String = mMsgV2
            If R = "<Replace>" Then
                R = ModelObject.Description(QDeDescriptionType.Text)
            End If
            Return R
        End Get
    End Property

    ''' <summary>
    ''' Same substitution for the third value. A model object is needed as soon as the value is
    ''' "&lt;Replace&gt;".
    ''' </summary>
    Public ReadOnly Property MsgV3() As String
        Get
            Dim R As String = mMsgV3
            If R = "<Replace>" Then
                R = ModelObject.Description(QDeDescriptionType.Text)
            End If
            Return R
        End Get
    End Property

    ''' <summary>
    ''' Same substitution for the fourth value, the last one that TextMessage and the key receive.
    ''' </summary>
    Public ReadOnly Property MsgV4() As String
        Get
            Dim R As String = mMsgV4
            If R = "<Replace>" Then
                R = ModelObject.Description(QDeDescriptionType.Text)
            End If
            Return R
        End Get
    End Property

    ''' <summary>
    ''' Resolves the text in three stages: an explicit mText, else TextMessage with the dictionary
    ''' fallback, else "class number". The TypeText prefix is then put in front. E.g. an Error
    ''' message with number 22 and no override looks up "022" and passes "No technical name set" as
    ''' the fallback.
    ''' </summary>
    Public Property Text() As String
        Get
            Dim T As String
            Dim E As String = ""
            Dim N As String
            ' An unset mText compares equal to "" in VB, so only a non-empty override skips the
            ' lookup.
            If mText = "" Then
                ' Default texts are keyed by three digits, e.g. 5 gives "005". PadLeft never
                ' shortens, so 1000 gives "1000", finds no entry and passes "" as the fallback.
                N = Me.Number.ToString.PadLeft(3, CChar("0"))
                ' The ContainsKey check keeps E at "" for numbers without a default entry, so no
                ' lookup of a missing key takes place.
                If sDefaultMessage.ContainsKey(N) Then
                    E = sDefaultMessage(N)
                End If
                ' TextMessage receives the resolved values, so "<Replace>" markers arrive as the
                ' model object's text. E is only a fallback argument, and whether it shows depends
                ' on TextMessage.
                T = QDgGlobal.TextMessage(Me.Class, Me.Number, E, mDocuExists, MsgV1, MsgV2, MsgV3, MsgV4)
                ' Reading Text can set the documentation flag to True when a default long text
                ' exists. It never resets it, so DocuExistis can read False until Text has been
                ' read once.
                If Not mDocuExists Then
                    mDocuExists = sDefaultLongtext.ContainsKey(N)
                End If
            Else
                ' An explicit text is returned as is. Any &1 to &4 markers in it are not filled in
                ' here.
                T = mText
            End If
            ' Last fallback when no text is found, e.g. class R9E, number 7 gives "R9E 007".
            If T = "" Then
                T = String.Format("{0} {1:000}", Me.Class, Me.Number)
            End If
            ' The type prefix is added even when the text was set explicitly.
            Return TypeText() & T
        End Get
        Set(ByVal Value As String)
            ' Setting "" makes the getter look up the default text again.
            mText = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the flag as currently stored, so its value depends on whether Text has already run
    ''' its lookup.
    ''' </summary>
    Public ReadOnly Property DocuExistis() As Boolean
        Get
            Return mDocuExists
        End Get
    End Property

    ''' <summary>
    ''' Part of the key, and compared in ViewsSort with the area of filter views. The setter does
    ''' not raise OnKeyChanged, so changing it changes Key without notifying listeners from here.
    ''' </summary>
    Public Property AreaType() As QDeAreaType
        Get
            Return mAreaType
        End Get
        Set(ByVal iValue As QDeAreaType)
            mAreaType = iValue
        End Set
    End Property

    ''' <summary>
    ''' Plain stored flag with no other effect in this class.
    ''' </summary>
    Public Property DocuDisplayImmediately() As Boolean
        Get
            Return mDocuDisplayImmediately
        End Get
        Set(ByVal Value As Boolean)
            mDocuDisplayImmediately = Value
        End Set
    End Property
    ''' <summary>
    ''' Nothing unless the property constructor was used. When set, KeyCalculate appends its Name.
    ''' </summary>
    Public ReadOnly Property [Property]() As QDpPropertyBase
        Get
            Return mProperty
        End Get
    End Property

    ''' <summary>
    ''' Builds HTML for the long text. It tries TextMessageLong first, then the stored long text,
    ''' then cDefaultMissing, and puts a heading with Text and Name where "&lt;BODY&gt;" appears.
    ''' E.g. for number 995, when TextMessageLong returns "", the stored long text gets an h3
    ''' heading followed by its paragraphs.
    ''' </summary>
    Public Function Details() As String
        ' Passes the raw mMsgV fields, so a "<Replace>" marker is not swapped for the model
        ' description in the long text.
        Dim result As String = QDgGlobal.TextMessageLong(Me.Class, Number, "", mMsgV1, mMsgV2, mMsgV3, mMsgV4)
        ' Reading Text here also runs its default lookup, which can set the documentation flag as
        ' a side effect of building the heading.
        Dim TopText As String = String.Format("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8""><BODY><h3>  {0} [{1}]</h3>", Text, Name)
        ' The built-in long text is only a fallback, looked up by the same three-digit padding
        ' that Text uses.
        If result = "" Then
            Dim number3 As String = Me.Number.ToString.PadLeft(3, CChar("0"))
            If sDefaultLongtext.ContainsKey(number3) Then
                result = sDefaultLongtext.Item(number3)
            Else
                ' Used for every number without a stored long text. Whether this constant contains
                ' "<BODY>" decides whether a heading is added.
                result = cDefaultMissing
            End If
        End If
        ' The heading and the charset meta tag replace every "<BODY>". A long text without
        ' "<BODY>" is returned without a heading.
        result = result.Replace("<BODY>", TopText)
        Return result
    End Function

    ''' <summary>
    ''' Picks the view in which to show this message's model object. Of the element's message views,
    ''' those visible on a main form are ranked first, and ViewsSort picks one from that group.
    ''' </summary>
    Public Function View(ByVal iForm As QDfForm) As IQDView
        Dim ViewAreaType As QDeAreaType
        ' Stays Nothing unless one of the ViewsSort calls below picks a view.
        Dim Result As IQDView = Nothing
        ' Collects only the views whose area is visible on the main form. Those views are removed
        ' from ViewsPossible, so the two collections never share a view.
        Dim Views As New QDcView(QDgGlobal.DisplayClassAndMethod)
        Dim ViewsPossible As QDcView
        Dim ViewLoop As IQDView
        If TypeOf ModelObject Is QDbElement Then
            ViewsPossible = DirectCast(ModelObject, QDbElement).FindMessageViews
            If TypeOf iForm Is QDfMain Then
                ' Loop over a copy from ToArray, because views are removed from ViewsPossible
                ' inside the loop.
                For Each ViewLoop In ViewsPossible.ToArray()
                    ViewAreaType = ViewLoop.DisplayContext.AreaType
                    ' Visibility is asked per area type, so all views of a visible area move to
                    ' Views together.
                    If CType(iForm, QDfMain).ViewVisible(ViewAreaType) Then
                        Views.Add(ViewLoop, True)
                        ViewsPossible.Remove(ViewLoop)
                    End If
                Next
                ' Views already shown on the main form are preferred. The hidden ones are ranked
                ' only when none of the possible views is visible.
                If Views.Count > 0 Then
                    Result = ViewsSort(Views)
                End If
            End If
            ' Reached directly when iForm is not a QDfMain, so all possible views are ranked. If
            ' the model object is not a QDbElement, the result is Nothing.
            If ViewsPossible.Count > 0 AndAlso Result Is Nothing Then
                Result = ViewsSort(ViewsPossible)
            End If
        End If

        View = Result
    End Function

    ''' <summary>
    ''' Returns the names of correction commands offered for this message, in argument order. E.g.
    ''' number 22 gives only "EditElement", while number 2 gives "EditElement" then
    ''' "RemoveModelObject". This file sets class and number only in the constructors, so an
    ''' instance reaches one branch and stores one list.
    ''' </summary>
    Public Function CorrectionCommands() As ArrayList
        Dim number As Integer
        ' Created on first use, so the method works on any instance, including Root.
        If mCorrections Is Nothing Then
            mCorrections = New ArrayList
        End If

        ' Any class other than "R9E" leaves number at 0, so it falls to Case Else and gets an
        ' empty command list.
        If Me.Class = "R9E" Then number = CInt(Me.Number)
        ' Numbers share command sets: 16 to 22, 49 and 56 offer only EditElement; 4, 27 and 987 to
        ' 990 offer only RemoveModelObject; 3, 24, 26, 33 and 50 offer SelectValues then
        ' RemoveModelObject.
        Select Case number
            Case 2
                ' In an instance method a VB Static local belongs to each instance. It caches this
                ' message's index into its own mCorrections, so the list is built once and the
                ' same ArrayList is returned on later calls. A caller that changes the returned
                ' list changes what later calls get.
                Static S_2 As Integer = -1
                If S_2 < 0 Then
                    ' ArrayList.Add returns the index at which the new list was stored. The Static
                    ' keeps that index for later calls.
                    S_2 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_2), ArrayList)
            Case 3
                Static S_3 As Integer = -1
                If S_3 < 0 Then
                    S_3 = mCorrections.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_3), ArrayList)
            Case 4
                Static S_4 As Integer = -1
                If S_4 < 0 Then
                    S_4 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_4), ArrayList)
            Case 8
                Static S_8 As Integer = -1
                If S_8 < 0 Then
                    S_8 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_8), ArrayList)
            Case 9
                Static S_9 As Integer = -1
                If S_9 < 0 Then
                    S_9 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_9), ArrayList)
            Case 14
                Static S_14 As Integer = -1
                If S_14 < 0 Then
                    S_14 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_14), ArrayList)
            Case 15
                Static S_15 As Integer = -1
                If S_15 < 0 Then
                    S_15 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_15), ArrayList)
            Case 16
                Static S_16 As Integer = -1
                If S_16 < 0 Then
                    S_16 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_16), ArrayList)
            Case 17
                Static S_17 As Integer = -1
                If S_17 < 0 Then
                    S_17 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_17), ArrayList)
            Case 18
                Static S_18 As Integer = -1
                If S_18 < 0 Then
                    S_18 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_18), ArrayList)
            Case 19
                Static S_19 As Integer = -1
                If S_19 < 0 Then
                    S_19 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_19), ArrayList)
            Case 20
                Static S_20 As Integer = -1
                If S_20 < 0 Then
                    S_20 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_20), ArrayList)
            Case 21
                Static S_21 As Integer = -1
                If S_21 < 0 Then
                    S_21 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_21), ArrayList)
            Case 22
                Static S_22 As Integer = -1
                If S_22 < 0 Then
                    S_22 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_22), ArrayList)
            Case 23
                Static S_23 As Integer = -1
                If S_23 < 0 Then
                    S_23 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_23), ArrayList)
            Case 24
                Static S_24 As Integer = -1
                If S_24 < 0 Then
                    S_24 = mCorrections.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_24), ArrayList)
            Case 25
                Static S_25 As Integer = -1
                If S_25 < 0 Then
                    S_25 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_25), ArrayList)
            Case 26
                Static S_26 As Integer = -1
                If S_26 < 0 Then
                    S_26 = mCorrections.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_26), ArrayList)
            Case 27
                Static S_27 As Integer = -1
                If S_27 < 0 Then
                    S_27 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_27), ArrayList)
            Case 29
                Static S_29 As Integer = -1
                If S_29 < 0 Then
                    S_29 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_29), ArrayList)
            Case 30
                Static S_30 As Integer = -1
                If S_30 < 0 Then
                    S_30 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_30), ArrayList)
            Case 33
                Static S_33 As Integer = -1
                If S_33 < 0 Then
                    S_33 = mCorrections.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_33), ArrayList)
            Case 34
                Static S_34 As Integer = -1
                If S_34 < 0 Then
                    S_34 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_34), ArrayList)
            Case 36
                Static S_36 As Integer = -1
                If S_36 < 0 Then
                    S_36 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_36), ArrayList)
            Case 37
                Static S_37 As Integer = -1
                If S_37 < 0 Then
                    S_37 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_37), ArrayList)
            Case 38
                Static S_38 As Integer = -1
                If S_38 < 0 Then
                    S_38 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_38), ArrayList)
            Case 44
                Static S_44 As Integer = -1
                If S_44 < 0 Then
                    S_44 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_44), ArrayList)
            Case 49
                Static S_49 As Integer = -1
                If S_49 < 0 Then
                    S_49 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_49), ArrayList)
            Case 50
                Static S_50 As Integer = -1
                If S_50 < 0 Then
                    S_50 = mCorrections.Add(CorrectionCreate("SelectValues", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_50), ArrayList)
            Case 53
                Static S_53 As Integer = -1
                If S_53 < 0 Then
                    ' 53 is the only number that offers SaveQuery, ahead of RemoveModelObject.
                    S_53 = mCorrections.Add(CorrectionCreate("SaveQuery", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_53), ArrayList)
            Case 56
                Static S_56 As Integer = -1
                If S_56 < 0 Then
                    S_56 = mCorrections.Add(CorrectionCreate("EditElement"))
                End If
                Return CType(mCorrections(S_56), ArrayList)
            Case 996
                Static S_996 As Integer = -1
                If S_996 < 0 Then
                    S_996 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_996), ArrayList)
            Case 994
                Static S_994 As Integer = -1
                If S_994 < 0 Then
                    S_994 = mCorrections.Add(CorrectionCreate("EditElement", "RemoveModelObject"))
                End If
                Return CType(mCorrections(S_994), ArrayList)
            Case 990
                Static S_990 As Integer = -1
                If S_990 < 0 Then
                    S_990 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_990), ArrayList)
            Case 989
                Static S_989 As Integer = -1
                If S_989 < 0 Then
                    S_989 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_989), ArrayList)
            Case 988
                Static S_988 As Integer = -1
                If S_988 < 0 Then
                    S_988 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_988), ArrayList)
            Case 987
                Static S_987 As Integer = -1
                If S_987 < 0 Then
                    S_987 = mCorrections.Add(CorrectionCreate("RemoveModelObject"))
                End If
                Return CType(mCorrections(S_987), ArrayList)
            Case Else
                ' Shared by every number without its own case. It holds the index of one empty
                ' list.
                Static SZ As Integer = -1
                If SZ < 0 Then
                    SZ = mCorrections.Add(New ArrayList)
                End If
                Return CType(mCorrections(SZ), ArrayList)
        End Select
    End Function

    ''' <summary>
    ''' Picks one view from a collection by the area type of each view's display context. View calls
    ''' it first with the visible views and then with all candidates when that gave nothing.
    ''' </summary>
    Private Function ViewsSort(ByVal iViews As QDcView) As IQDView
        Dim R As IQDView = Nothing
        Dim V As IQDView
        Dim AreaType As QDeAreaType
        ' Starts at 0, so the first view of any ranked tier is taken. While it is still 0, no
        ' ranked area has been seen, which the Case Else branch relies on.
        Dim Best As Integer
        ' Scores: Row, Column and Aggregated 100; cell areas 80; filter areas 70, or 75 when the
        ' view's area equals this message's area; InfoProvider 10. The strict "<" keeps the first
        ' view found in each tier. Returns Nothing for an empty collection.
        For Each V In iViews
            AreaType = V.DisplayContext.AreaType
            Select Case AreaType
                Case QDeAreaType.Row, QDeAreaType.Column, QDeAreaType.Aggregated
                    If Best < 100 Then
                        Best = 100
                        R = V
                    End If
                Case QDeAreaType.CellNormal, QDeAreaType.Flat, QDeAreaType.CellExternal
                    If Best < 80 Then
                        Best = 80
                        R = V
                    End If
                Case QDeAreaType.Filter, QDeAreaType.FilterSpace, QDeAreaType.FilterState
                    If AreaType = Me.AreaType Then
                        Best = 75
                        R = V
                    End If
                    ' A filter view scores 70 only while Best is still 0 or 10, that is, while
                    ' only unranked or InfoProvider views have been seen.
                    If Best < 70 Then
                        Best = 70
                        R = V
                    End If
                Case QDeAreaType.InfoProvider
                    ' Taken only while Best is 0, so an InfoProvider view never displaces a ranked
                    ' view.
                    If Best < 10 Then
                        Best = 10
                        R = V
                    End If
                Case Else
                    ' Other areas never raise Best. Each one replaces the pick while nothing has
                    ' scored, so the last of them wins.
                    If Best = 0 Then
                        R = V
                    End If
            End Select
        Next
        Return R
    End Function

    ''' <summary>
    ''' Wraps the given command names in a new ArrayList in argument order. With no arguments it
    ''' returns an empty list.
    ''' </summary>
    Private Function CorrectionCreate(ByVal ParamArray iCommandName() As String) As ArrayList
        Dim R As New ArrayList

        R.AddRange(iCommandName)

        Return R
    End Function

    ''' <summary>
    ''' Returns the prefix for the message type from TextPool, passing the literal as its default
    ''' argument, e.g. Warning with the default gives "Warning: ". Success has no case here, so
    ''' success messages carry no prefix although InitIconId gives them an icon.
    ''' </summary>
    Private Function TypeText() As String
        Dim Result As String
        Select Case MessageType
            Case QDeMessageType.Abort
                Result = QDgGlobal.TextPool("085", "Fatal:")
            Case QDeMessageType.Error
                Result = QDgGlobal.TextPool("086", "Error:")
            Case QDeMessageType.Information
                Result = QDgGlobal.TextPool("087", "Info:")
            Case QDeMessageType.Warning
                Result = QDgGlobal.TextPool("088", "Warning:")
            Case Else
                Result = ""
        End Select
        ' The space is added only after a non-empty prefix, so unlisted types leave the text
        ' unchanged.
        If Result.Length > 0 Then
            Result &= " "
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Maps the message type to its icon id. Init stores the result, so the icon reflects the type
    ''' at construction.
    ''' </summary>
    Private Function InitIconId() As Integer
        Select Case MessageType
            ' No Case Else, so any other message type returns 0.
            Case QDeMessageType.Abort
                Return QDgConstants.IconId.MessageAbort
            Case QDeMessageType.Error
                Return QDgConstants.IconId.MessageError
            Case QDeMessageType.Information
                Return QDgConstants.IconId.MessageInformation
            Case QDeMessageType.Success
                Return QDgConstants.IconId.MessageSuccess
            Case QDeMessageType.Warning
                Return QDgConstants.IconId.MessageWarning
        End Select
    End Function
#Region "IQDKeyedCollectionEntry"
    ''' <summary>
    ''' Identifies the message in keyed collections. It is computed on each read from the current
    ''' model key, area and resolved values.
    ''' </summary>
    Public Overrides Property Key() As String
        Get
            Dim ModelKey As String = ""
            ' A message without a model object uses "" as the model part of the key.
            If Not (ModelObject Is Nothing) Then
                ModelKey = ModelObject.Key
            End If

            Return KeyCalculate(ModelKey)
        End Get
        Set(ByVal iValue As String)
            ' The key is always derived, so a set only logs.
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Key cannot be changed", "")
        End Set
    End Property

    ''' <summary>
    ''' Concatenates the parts without separators. E.g. type Error, class R9E, number 17, area
    ''' Filter, MsgV1 "X" and model key "K1" give ToAbap(Error) followed by "R9E17FilterX" and "K1".
    ''' </summary>
    Private Function KeyCalculate(ByVal iModelKey As String) As String
        Dim R As String
        ' The number is not padded here, unlike in Name: 7 gives "7".
        R = QDgEnum.ToAbap(mType) & mClass & CType(mNumber, String) & AreaType.ToString
        ' The message values enter the key after "<Replace>" substitution, so the key changes when
        ' the model object's text changes.
        R &= MsgV1 & MsgV2 & MsgV3 & MsgV4
        ' Two messages with the same type, class, number, area, values, model object and property
        ' get the same key.
        If Me.Property Is Nothing Then
            R &= iModelKey
        Else
            R &= iModelKey & Me.Property.Name
        End If
        Return R
    End Function

    ''' <summary>
    ''' Handles a key change of the model object. It rebuilds this message's key from the old and
    ''' the new model key and raises its own change.
    ''' </summary>
    Public Sub KeyChangedHandler(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs)
        Dim OldKey As String, NewKey As String
        ' Both keys are built the same way from the model object's old and new keys, so listeners
        ' can find the message under its old key.
        OldKey = KeyCalculate(iEventArgs.OldKey)
        NewKey = KeyCalculate(iEventArgs.NewKey)
        OnKeyChanged(New QDaKeyChangedEventArgs(OldKey, NewKey))
    End Sub
#End Region 'IQDKeyedCollectionEntry
    Protected Overrides ReadOnly Property Deps() As QDcCollectionBase
        Get
            ' A message has no dependent elements.
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Adds the Message bit to the caller's flags with Or, which keeps bits already set. The base
    ''' class then extends the same ByRef value, so the caller sees both changes.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, _
              ByRef cPopupMenu As QDePopupMenu)
        ' The message flag is added before the base class handles the menu.
        cPopupMenu = cPopupMenu Or QDePopupMenu.Message
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <summary>
    ''' The answer goes to the ByRef cResult through ToCommandAllowed, with the command type as the
    ''' only deciding factor.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
            ByVal iCommandContext As QDbCommandContext, _
            ByRef cResult As QDeCommandAllowed)
        ' Every command is allowed except changing the edit display.
        If TypeOf iCommand Is QDbCommandChangeEditDisplay Then
            ToCommandAllowed(False, cResult)
        Else
            ToCommandAllowed(True, cResult)
        End If
    End Sub

    ''' <summary>
    ''' Builds the base header first and then overwrites the view's name and text with this
    ''' message's Name and Text. The base result is returned unchanged, and reading Text can set the
    ''' documentation flag.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim Result As QDeToDisplayResult
        Result = MyBase.ToDisplayHeader(cView, iDisplayContext)
        cView.Name = Me.Name
        ' In instance-debug mode the view key is appended so views can be told apart.
        If QDgConstants.InstanceDebug Then
            cView.Text = Me.Text & "-" & cView.Key
        Else
            cView.Text = Me.Text
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Both parameters are ignored.
    ''' </summary>
    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        ' Messages are never part of a multi-selection.
        Return False
    End Function

    ''' <summary>
    ''' Reads Name and Text, so it has the same side effect on the documentation flag as any other
    ''' read of Text.
    ''' </summary>
    Public Overrides ReadOnly Property _Debug() As String
        Get
            Return String.Format("MSG {0}: {1}", Me.Name, Me.Text)
        End Get
    End Property
End Class

' Keeps the query designer's user settings in one shared instance, Options, whose fields start at
' constant defaults before the private constructor tries Load. Settings travel as a serializable
' Data structure. Save packs the fields into it, writes it with a SOAP formatter to Options.xml
' and appends XML comments naming each QDeLayout value. Load reads the structure back and assigns
' it through the public properties, so any changed setting that has a Changed event raises it. A
' SerializationBinder limits which types the formatter may create while reading, LoadDefault
' restores the constants, and DoLayoutCommand runs the command that matches the current layout.
Option Explicit On 
Option Strict On

Imports System.IO
Imports System.Xml
Imports System.ComponentModel
Imports System.Runtime.Serialization

Friend NotInheritable Class QDbOptions
    Private Sub New()
        MyBase.New()
        ' The binder must be set before Load, which is the first deserialization. The formatter is
        ' kept for the life of the instance and reused by Save and Load.
        mFormatter = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter()
        mFormatter.Binder = New DataBinder()
        Load()
    End Sub 'New 

#Region "Data"

    ''' <summary>
    ''' Writes in two passes. The serialized Data replaces the whole file (FileMode.Create), then
    ''' the file is reopened in append mode and an XmlTextWriter adds one comment per QDeLayout
    ''' name, which lists the layouts a user may set.
    ''' </summary>
    Public Function Save() As Boolean
        Dim lSuccess As Boolean = True
        Dim lWriter As XmlTextWriter = Nothing
        Dim lLayouts() As String = [Enum].GetNames(GetType(QDeLayout))
        Dim lLayout As String = Nothing

        'Dump the options
        mData = New Data(mThemed, mDrawStyle, mPropertyColor, mModalDialogs, mAlternativeOpen, mAlternativeSave, mIsTestCase, mDefaultTexts, mTestLayout, mLayout)
        mStream = New FileStream(mFileName, FileMode.Create, FileAccess.Write, FileShare.None)
        If Not mStream Is Nothing Then
            mFormatter.Serialize(mStream, mData)
            mStream.Close()
            'Afterwards use the XML writer
            mStream = New FileStream(mFileName, FileMode.Append)
            lWriter = New XmlTextWriter(mStream, Nothing)
            'Write all layouts comments
            lWriter.WriteComment("Following layouts for query designer are available:")
            For Each lLayout In lLayouts
                lWriter.WriteComment(lLayout)
            Next

            lWriter.Close()
        Else
            lSuccess = False
        End If

        Return lSuccess
    End Function 'Save

    ''' <summary>
    ''' Returns False and leaves every setting untouched when the file does not exist. If reading
    ''' fails, for example with the binder's SerializationException, the error reaches the caller
    ''' after Finally closes the stream, and nothing is assigned, because the properties are set
    ''' only after Deserialize returns.
    ''' </summary>
    Public Function Load() As Boolean
        Dim lSuccess As Boolean

        mStream = Nothing
        If File.Exists(mFileName) Then
            mStream = New FileStream(mFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        End If
        If Not mStream Is Nothing Then
            Try
                ' Properties are set rather than fields, so Themed, DrawStyle, PropertyColor,
                ' ModalDialogs and Layout raise their events when the stored value differs. During
                ' construction no handler can be attached yet, so these events reach no one.
                mData = CType(mFormatter.Deserialize(mStream), Data)
                Me.Themed = mData.Themed
                Me.DrawStyle = mData.DrawStyle
                Me.PropertyColor = mData.PropertyColor
                Me.ModalDialogs = mData.ModalDialogs
                Me.AlternativeOpen = mData.AlternativeOpen
                Me.AlternativeSave = mData.AlternativeSave
                Me.IsTestCase = mData.IsTestCase
                Me.DefaultTexts = mData.DefaultTexts
                Me.TestLayout = mData.TestLayout
                Me.Layout = mData.Layout
                lSuccess = True
            Finally
                mStream.Close()
            End Try
        End If

        Return lSuccess
    End Function

    ''' <summary>
    ''' Goes through the same setters as Load, so restoring defaults raises the event of each
    ''' evented setting whose value differs. The color is rebuilt from its name on each call.
    ''' </summary>
    Public Sub LoadDefault()
        Me.Themed = cThemed
        Me.DrawStyle = cDrawStyle
        Me.PropertyColor = System.Drawing.Color.FromName(cPropertyColor)
        Me.ModalDialogs = cModalDialogs
        Me.AlternativeOpen = cAlternativeOpen
        Me.AlternativeSave = cAlternativeSave
        Me.IsTestCase = cIsTestCase
        Me.DefaultTexts = cDefaultTexts
        Me.TestLayout = cTestLayout
        Me.Layout = cLayout
    End Sub

    ''' <summary>
    ''' The formatter writes the fields of this structure. A field of a type other than those in
    ''' cDataTypes, a primitive or String is refused by DataBinder when Load reads it.
    ''' </summary>
    <Serializable()> _
    Private Structure Data
        Public Themed As Boolean
        Public DrawStyle As QDeDefaultStyles
        Public PropertyColor As System.Drawing.Color
        Public ModalDialogs As Boolean
        Public AlternativeOpen As Boolean
        Public AlternativeSave As Boolean
        Public IsTestCase As Boolean
        Public DefaultTexts As Boolean
        Public TestLayout As String
        Public Layout As QDeLayout

        Public Sub New(ByVal iThemed As Boolean, _
                       ByVal iDrawStyle As QDeDefaultStyles, _
                       ByVal iPropertyColor As System.Drawing.Color, _
                       ByVal iModalDialogs As Boolean, _
                       ByVal iAlterantiveOpen As Boolean, _
                       ByVal iAlternativeSave As Boolean, _
                       ByVal iIsTestCase As Boolean, _
                       ByVal iDefaultTexts As Boolean, _
                       ByVal iTestLayout As String, _
                       ByVal iLayout As QDeLayout _
                       )
            Themed = iThemed
            DrawStyle = iDrawStyle
            PropertyColor = iPropertyColor
            ModalDialogs = iModalDialogs
            AlternativeOpen = iAlterantiveOpen
            AlternativeSave = iAlternativeSave
            IsTestCase = iIsTestCase
            DefaultTexts = iDefaultTexts
            TestLayout = iTestLayout
            Layout = iLayout
        End Sub
    End Structure 'Data

    'Resolves only the types that make up the options data
    Private NotInheritable Class DataBinder
        Inherits SerializationBinder

        Private Shared ReadOnly cDataTypes() As Type = {GetType(Data), GetType(QDeDefaultStyles), GetType(QDeLayout), GetType(System.Drawing.Color)}

        ''' <summary>
        ''' A listed type is accepted only if both its full name and its simple assembly name
        ''' (version and culture dropped) match. Nested Data is therefore compared under its
        ''' FullName with the "+" separator. Otherwise only primitive types and String are allowed,
        ''' and any other type ends the read with a SerializationException.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim lAssemblyName As String = New System.Reflection.AssemblyName(assemblyName).Name
            For Each lType As Type In cDataTypes
                If lType.FullName = typeName AndAlso lType.Assembly.GetName().Name = lAssemblyName Then
                    Return lType
                End If
            Next
            ' Type.GetType without an assembly name searches the calling assembly and mscorlib,
            ' which is where the primitive types and String are found.
            Dim lSystemType As Type = Type.GetType(typeName, False)
            If lSystemType IsNot Nothing AndAlso (lSystemType.IsPrimitive OrElse lSystemType Is GetType(String)) Then
                Return lSystemType
            End If
            Throw New SerializationException("Unexpected type in options file: " & typeName)
        End Function
    End Class 'DataBinder
#End Region

#Region "Appeareance"

    Private Const cThemed As Boolean = True
    ''' <summary>
    ''' Each field starts at its constant before the constructor calls Load, so a missing file
    ''' leaves these defaults in place.
    ''' </summary>
    Private mThemed As Boolean = cThemed

    Public Event ThemedChanged()

    ''' <summary>
    ''' These attributes feed a property grid. Description and Category label the entry, and
    ''' DefaultValue lets the grid show when the value differs from the constant and reset it.
    ''' </summary>
    <Description("Themed output on a themed OS"), Category("Appeareance"), DefaultValue(cThemed)> _
    Public Property Themed() As Boolean
        Get
            Return mThemed
        End Get
        Set(ByVal Value As Boolean)
            ' The event fires only on a real change, so assigning the same value, as Load may do,
            ' does nothing.
            If mThemed <> Value Then
                mThemed = Value
                RaiseEvent ThemedChanged()
            End If
        End Set
    End Property


    Private Const cDrawStyleName As String = "Custom"
    Private Const cDrawStyle As QDeDefaultStyles = QDeDefaultStyles.Custom
    Private mDrawStyle As QDeDefaultStyles = cDrawStyle

    Public Event DrawStyleChanged()

    ''' <summary>
    ''' The enum default is given by name through cDrawStyleName, which must stay equal to the name
    ''' of cDrawStyle for the grid to treat Custom as the default.
    ''' </summary>
    <Description("Style to use for drawing default boxes"), Category("Appeareance"), DefaultValue(GetType(QDeDefaultStyles), cDrawStyleName)> _
    Public Property DrawStyle() As QDeDefaultStyles
        Get
            Return mDrawStyle
        End Get
        Set(ByVal Value As QDeDefaultStyles)
            If mDrawStyle <> Value Then
                mDrawStyle = Value
                RaiseEvent DrawStyleChanged()
            End If
        End Set
    End Property
#End Region

#Region "Coloring"

    Private Const cPropertyColor As String = "LightSteelBlue"
    ''' <summary>
    ''' Color.FromName yields a named color. Color equality compares the name as well as the ARGB
    ''' value, so the setter treats a color with the same ARGB but no name as a change.
    ''' </summary>
    Private mPropertyColor As Color = Color.FromName(cPropertyColor)

    Public Event PropertyColorChanged()

    <Description("Color of property frames"), Category("Coloring"), DefaultValue(GetType(System.Drawing.Color), cPropertyColor)> _
    Public Property PropertyColor() As System.Drawing.Color
        Get
            Return mPropertyColor
        End Get
        Set(ByVal Value As Color)
            If Not mPropertyColor.Equals(Value) Then
                mPropertyColor = Value
                RaiseEvent PropertyColorChanged()
            End If
        End Set
    End Property
#End Region

#Region "Behaviour"

    Private Const cModalDialogs As Boolean = False
    Private mModalDialogs As Boolean = cModalDialogs

    Public Event ModalDialogsChanged()

    <Description("Use modal dialog display"), Category("Behaviour"), DefaultValue(cModalDialogs)> _
    Public Property ModalDialogs() As Boolean
        Get
            Return mModalDialogs
        End Get
        Set(ByVal Value As Boolean)
            If Not mModalDialogs.Equals(Value) Then
                mModalDialogs = Value
                RaiseEvent ModalDialogsChanged()
            End If
        End Set
    End Property
#End Region

#Region "TestCase"

    ''' <summary>
    ''' The test settings have no events, so a change takes effect only where code reads them.
    ''' </summary>
    Private Const cAlternativeOpen As Boolean = False
    Private mAlternativeOpen As Boolean = cAlternativeOpen

    <Description("Use an alternative open dialog instead of using OpenSaveServices"), Category("TestSettings"), DefaultValue(cAlternativeOpen)> _
    Public Property AlternativeOpen() As Boolean
        Get
            Return mAlternativeOpen
        End Get
        Set(ByVal Value As Boolean)
            mAlternativeOpen = Value
        End Set
    End Property

    Private Const cAlternativeSave As Boolean = False
    Private mAlternativeSave As Boolean = cAlternativeSave

    <Description("Use an alternative save dialog instead of using OpenSaveServices"), Category("TestSettings"), DefaultValue(cAlternativeSave)> _
    Public Property AlternativeSave() As Boolean
        Get
            Return mAlternativeSave
        End Get
        Set(ByVal Value As Boolean)
            mAlternativeSave = Value
        End Set
    End Property

    Private Const cIsTestCase As Boolean = False
    Private mIsTestCase As Boolean = cIsTestCase

    <Description("Is query designer running in a test case"), Category("TestSettings"), DefaultValue(cIsTestCase)> _
    Public Property IsTestCase() As Boolean
        Get
            Return mIsTestCase
        End Get
        Set(ByVal Value As Boolean)
            mIsTestCase = Value
        End Set
    End Property

    Private Const cDefaultTexts As Boolean = False
    Private mDefaultTexts As Boolean = cDefaultTexts

    <Description("Use default texts instead of loading texts from server"), Category("TestSettings"), DefaultValue(cDefaultTexts)> _
    Public Property DefaultTexts() As Boolean
        Get
            Return mDefaultTexts
        End Get
        Set(ByVal Value As Boolean)
            mDefaultTexts = Value
        End Set
    End Property

    Private Const cTestLayout As String = ""
    Private mTestLayout As String = cTestLayout

    <Description("Name of the xml-file that holds the layout configuration."), Category("TestSettings"), DefaultValue(cTestLayout)> _
    Public Property TestLayout() As String
        Get
            Return mTestLayout
        End Get
        Set(ByVal Value As String)
            mTestLayout = Value
        End Set
    End Property

#End Region

#Region "Layouts"

    Private Const cLayout As QDeLayout = QDeLayout.Default
    Private mLayout As QDeLayout = cLayout

    Public Event QDLayoutChanged()

    <Description("Layout of Query Designer"), Category("Layout"), DefaultValue(cLayout)> _
    Public Property Layout() As QDeLayout
        Get
            Return mLayout
        End Get
        Set(ByVal Value As QDeLayout)
            ' Setting Layout does not run the layout command. DoLayoutCommand must be called for
            ' the new layout to be applied.
            If Not mLayout.Equals(Value) Then
                mLayout = Value
                RaiseEvent QDLayoutChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the layout from QDgGlobal.Options rather than from this instance. It maps Default to
    ''' the command PredefinedDefault and QD3xStyle to PredefinedOldQueryDesigner, then executes
    ''' that command through the given manager. Any other layout, or a name for which the manager
    ''' returns Nothing, executes nothing.
    ''' </summary>
    Public Sub DoLayoutCommand(ByVal iCommandManager As QDbCommandManager)
        'Depending on the layout the command has to be chosen.
        Dim lLayoutCommand As QDbCommandBase = Nothing

        Select Case QDgGlobal.Options.Layout
            Case QDeLayout.Default
                lLayoutCommand = iCommandManager.CommandGet("PredefinedDefault")
            Case QDeLayout.QD3xStyle
                lLayoutCommand = iCommandManager.CommandGet("PredefinedOldQueryDesigner")
        End Select

        If Not lLayoutCommand Is Nothing Then
            iCommandManager.DoExecuteCommand(lLayoutCommand)
        End If
    End Sub
#End Region 'Layouts

    ''' <summary>
    ''' Shared instance created on first use of the class. The private constructor means no other
    ''' instance exists, and constructing it already reads the options file.
    ''' </summary>
    Public Shared ReadOnly Options As New QDbOptions
    Private mData As Data
    ''' <summary>
    ''' A relative path, resolved against the process's current directory each time the file is
    ''' opened.
    ''' </summary>
    Private Const mFileName As String = "Options.xml"
    Private mFormatter As IFormatter = Nothing
    ''' <summary>
    ''' Shared by Save and Load between opening and closing the file. It is reassigned on each call
    ''' and not kept open afterwards.
    ''' </summary>
    Private mStream As Stream = Nothing

End Class

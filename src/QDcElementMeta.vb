Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcElementMeta"
''' <summary >
'''		<para language = "C++">Represents a collection of QDbElementMeta objects.</para>
''' </summary >
Friend Class QDcElementMeta : Inherits QDcElement
	Implements IQDLoadOnDemand, IQDCollectionEntry
	' ===================
	' === Constructor ===
	' ===================
#Region "QDcElementMeta: Variables"

	''' <summary>
	'''		<para language = "C++">infoobject type of element</para>
	''' </summary >
	Protected mInfoObjectType As QDeInfoObjectType

	''' <summary>
	'''		<para language = "C++">indicates that values have been loaded</para>
	''' </summary >
	Protected gLoaded As Boolean                                                         ' values loaded?

	''' <summary>
	'''		<para language = "C++">Indicates if the structure has subitems</para>
	''' </summary >
	Private mExpander As Boolean

#End Region

	''' <summary>
	'''		<para language = "C++">Private: init</para>
	''' </summary >
	Private Sub Init()
		' Runs after the QDcElement constructor has run its own Init, so this False replaces
		' the True set there. Swapping the order would flip the flag.
		Me.IsContainingQueryElements = False
	End Sub

	''' <summary >
	'''		<para language = "C++">Constructor</para>
	''' </summary >
	''' <param name="iDebugId">
	'''     <para language = "C++">debugId</para>
	''' </param >
	Public Sub New(ByVal iDebugId As String)
		MyBase.New(iDebugId)														         ' let the base constructor do his work
		Init()
	End Sub

       ''' <summary >
       '''		<para language = "C++">Constructor</para>
       ''' </summary >
       ''' <param name="iCollectionParent">
       '''		<para language = "C++">parent object</para>
       ''' </param >
       ''' <param name="iDebugId">
       '''     <para language = "C++">debugId</para>
       ''' </param >
       Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
           MyBase.New(iCollectionParent, iDebugId)												     ' let the base constructor do his work

           Init()
       End Sub

	''' <summary >
	'''		<para language = "C++">Constructor</para>
	''' </summary >
	''' <param name="iCollectionParent">
	'''		<para language = "C++">parent object</para>
	''' </param >
	''' <param name="iInfoObjectType">
	''' 	<para language = "C++">infoobject type of object</para>
	''' </param >
	''' <param name="iDebugId">
	'''     <para language = "C++">debugId</para>
	''' </param >
	Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iInfoObjectType As QDeInfoObjectType, ByVal iDebugId As String)
		MyBase.New(iCollectionParent, iDebugId)												     ' let the base constructor do his work

		Init()

		' Set after Init. The other constructors leave InfoObjectType at its default.
		mInfoObjectType = iInfoObjectType
	End Sub


	' -- read area --


	''' <summary>
	''' returns the loading state of collection
	''' </summary>
	Private Property mLoaded() As Boolean
		Get
			' Backed by the protected gLoaded, so a subclass writing gLoaded directly changes
			' what Loaded reports.
			Return Me.gLoaded
		End Get
		Set(ByVal Value As Boolean)
			Me.gLoaded = Value
		End Set
	End Property

	''' <summary>
	''' Returns the object type
	''' </summary>
	Public Property InfoObjectType() As QDeInfoObjectType
		Get
			Return mInfoObjectType
		End Get
		Set(ByVal Value As QDeInfoObjectType)
			mInfoObjectType = Value
		End Set
	End Property


	''' <summary>
	''' Returns if the structure has subitems
	''' </summary>
	Public Property Expander() As Boolean
		Get
			Return mExpander
		End Get
		Set(ByVal Value As Boolean)
			mExpander = Value
		End Set
	End Property

	Public Function GetStructures(ByVal iElements As QDcElement, ByVal iCheckKeyfig As Boolean, ByVal iReload As Boolean) As Boolean
		Dim cElement As QDbElement
		Dim cStructure As QDbStructure
		' Loads once, and later calls return the cached state until iReload is True.
		If Not mLoaded OrElse iReload Then
			' With no source collection nothing changes, and the current Loaded state is
			' returned even if it is False.
			If Not iElements Is Nothing Then
				If iReload Then
					' Clear also resets Loaded to False, so if the loop throws, the collection
					' stays marked as unloaded.
					Clear()
				End If
				For Each cElement In iElements
					If TypeOf cElement Is QDbStructure Then
						cStructure = CType(cElement, QDbStructure)
						' iCheckKeyfig True keeps only key figure structures, and False keeps
						' only the others. Elements that are not structures are ignored.
						If cStructure.IsKeyfigure = iCheckKeyfig Then
							Add(cStructure, True)
						End If
					End If
				Next
				' Marked loaded even when no structure matched, so an empty result is not
				' fetched again without iReload.
				mLoaded = True
				Me.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
			End If
		End If
		Return Me.Loaded
	End Function

	''' <summary >
	'''		<para language = "C++">Clears the collection</para>
	''' </summary >
	Public Overrides Sub Clear()
		MyBase.Clear()

		' Resetting Loaded makes the next GetValues or GetStructures call load again.
		Me.Loaded = False
	End Sub

	''' <summary >
	'''		<para language = "C++">Returns if the values are loaded</para>
	''' </summary >
	Public Property Loaded() As Boolean Implements IQDLoadOnDemand.Loaded
		Get
			Return mLoaded
		End Get
		Set(ByVal Value As Boolean)
			mLoaded = Value
		End Set
	End Property

	''' <summary >
	'''		<para language = "C++">Loads the values of the collection.</para>
	''' </summary >
	''' <param name="iReload">
	'''     <para language = "C++">Specifies whether to reload</para>
	''' </param >
	Public Overridable Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean Implements IQDLoadOnDemand.GetValues
		' load values
		If Not mLoaded OrElse iReload Then
			' Variables come from the parent characteristic and all other types from the
			' parent info provider. A parent of any other type makes the cast throw
			' InvalidCastException.
			If Me.InfoObjectType = QDeInfoObjectType.Variable Then
				' Both branches store the loader's result as the loaded state, so a failed
				' load reports False and is tried again on the next call.
				mLoaded = (CType(CollectionParent, QDbCharacteristic)).GetVariables(iReload)
			Else
				mLoaded = (CType(Me.CollectionParent, QDbInfoProvider)).GetValues(Me, iReload)
			End If
		End If

		' Raised on every call, including when the values were already loaded.
		Me.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)

		Return mLoaded
	End Function                                                                         ' GetValues


	''' <summary >
	'''     <para language = "C++">Is allowed?</para>
	''' </summary >
	Public ReadOnly Property IsAllowed() As Boolean Implements IQDLoadOnDemand.IsAllowed
		Get
			' Always True, so load on demand is never refused for this collection.
			Return True
		End Get
	End Property

	''' <summary >
	'''		<para language = "C++">calls OnRedisplayNecessary with a variablem action</para>
	''' </summary >
	Public Overloads Sub Redisplay()
		' inform the UI that a re- or new display is necessary
		Me.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
	End Sub                                                                              ' Redisplay
#Region "Display"
	''' <summary >
	'''		<para language = "C++">Displays the detail</para>
	''' </summary >
	Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
		Dim cResult As QDeToDisplayResult

		cResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
		' The placeholder is added after the base detail, so it appears below any entries. It
		' uses the key "_Loading" and shows only while Expander is set and nothing is loaded
		' yet.
		If Expander AndAlso Not Loaded Then
			cView.Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, iDisplayContext, Me, True, "_Loading", -1)
		End If
		Return cResult
	End Function 'ToDisplay
	''' <summary>
	''' Evaluates if a command is allowed
	''' </summary>
	''' <param name="iCommand">command to be checked</param>
	''' <param name="iCommandContext">command context</param>
	''' <param name="cResult">command allowed result</param>
	Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
		If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
			If iCommand.Name = "NewCalculated" OrElse iCommand.Name = "NewRestricted" Then
				' Both commands are enabled only in an info provider area. The base runs
				' afterwards on the same ByRef result and can still change it.
				QDgGlobal.ToCommandAllowed(True, cResult)

			End If
		End If

		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
	End Sub 'CommandAllowed

	''' <summary>
	''' Evaluates context menu content
	''' </summary>
	''' <param name="iCommandContext">command context</param>
	''' <param name="cPopupMenu">popup menu content</param>
	Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
		If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
			Select Case InfoObjectType
				Case QDeInfoObjectType.CalculatedKeyFigures
					' Or keeps the menu flags the caller already set.
					cPopupMenu = cPopupMenu Or QDePopupMenu.CalculatedNew
				Case QDeInfoObjectType.RestrictedKeyFigures
					cPopupMenu = cPopupMenu Or QDePopupMenu.RestrictedNew
			End Select
		End If

		' The base runs last, on the same ByRef flags, so it can add to or change what was set
		' above.
		MyBase.ContextMenu(iCommandContext, cPopupMenu)
	End Sub 'ContextMenu
#End Region


#Region "IQDCollectionEntry"
	''' <summary >
	'''		<para language = "C++">Returns the key of the collection item</para>
	''' </summary >
	''' <returns>
	''' 		<para language = "C++">Key of the collection item</para>
	''' </returns>
	Public Property Key() As String Implements IQDCollectionEntry.Key
		Get
			' The key is the debug id given at construction. The setter discards its value, so
			' the key never changes.
			Return pDebugId
		End Get
		Set(ByVal value As String)
		End Set
	End Property
	
	''' <summary>
	''' This class never raises KeyChanged, which matches a key that is fixed.
	''' </summary>
	Public Event KeyChanged As IQDCollectionEntry.KeyChangedEventHandler Implements IQDCollectionEntry.KeyChanged


#End Region

End Class 'QDcElementMeta
#End Region 'QDcElementMeta

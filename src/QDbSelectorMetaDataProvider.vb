' Answers the Selector's ISelGetMetaData calls for Query Designer characteristics, looking each
' one up by technical name in QDgGlobal.InfoObjects. LoadInfoObject fills the selector's info
' object with texts and display settings. LoadValues and LoadVariables copy a characteristic's
' values or variables into mValues and mVariables. The Values and Variables properties hand those
' out, and BindValues shows the values in a WinForms DataGrid. LoadValues must therefore run
' before Values or BindValues, and LoadVariables before Variables, or they see Nothing. Most
' Supports properties report no support in offline mode or when QDgCapabilities.IsPreApollo is set
' and server support otherwise, while values and variables are reported as client-side.
Option Explicit On 

Imports System
Imports System.Windows.Forms
Imports com.sap.bi.et.selector.api

' 
'   Supply the meta data to Selector
' 
Friend Class QDbSelectorMetaDataProvider
  Implements ISelGetMetaData

  ''' <summary>
  ''' Declared Private, so the Selector reaches it only through ISelGetMetaData.LoadInfoObject; it
  ''' fills cInfoObject in place and returns seSELT_OK on every path that completes.
  ''' </summary>
  Private Function ILoadInfoObject( _
      iInfoObjectName As String, _
      ByVal cInfoObject As ISelInfoObject) _
    As SELTProcessResult _
    Implements ISelGetMetaData.LoadInfoObject
    Dim lCharacteristic As QDbCharacteristic
    lCharacteristic = QDgGlobal.InfoObjects(iInfoObjectName)
    ' The base name comes from the characteristic found in InfoObjects, not from the
    ' iInfoObjectName string passed in.
    cInfoObject.BaseCharName = lCharacteristic.Name.Value
    ' ValueResolved is used rather than the raw text value, so the selector gets the text in its
    ' resolved form.
    cInfoObject.LongText = lCharacteristic.Text.ValueResolved
    ' Medium and short texts are set to empty strings, so the long text is the only text the
    ' selector receives.
    cInfoObject.MediumText = ""
    cInfoObject.ShortText = ""
    cInfoObject.PresentationType = SELTPresentation.seSELT_PRE_Key
    cInfoObject.TextType = SELTTextType.seSELT_TT_SELECTTEXT
    ' Only date characteristics get a specific display type; every other characteristic is left
    ' undefined for the selector to handle.
    If lCharacteristic.IsDateCharacteristic = True Then
      cInfoObject.DisplayType = SELTDisplayType.SELT_DT_DATE
    Else
      cInfoObject.DisplayType = SELTDisplayType.SELT_DT_UNDEFINED
    End If
    cInfoObject.ReadMode = SELTReadMode.SELT_RM_BASIC
    Return SELTProcessResult.seSELT_OK
  End Function

  ''' <summary>
  ''' Does not fill cHierarchies in either branch; only the returned status differs.
  ''' </summary>
  Public Function LoadHierarchies( _
      iInfoObjectName As String, _
      ByVal cHierarchies As ISelHierarchies) _
    As SELTProcessResult _
    Implements ISelGetMetaData.LoadHierarchies
    ' Succeeds when offline or on a server flagged pre-Apollo, and reports seSELT_ERROR on any
    ' other server.
    If QDgGlobal.IsOfflineMode = True OrElse _
        QDgCapabilities.IsPreApollo = True Then
      Return SELTProcessResult.seSELT_OK
    Else
      Return SELTProcessResult.seSELT_ERROR
    End If
  End Function

  ''' <summary>
  ''' Shared grid setup: binds the collection, then installs a table style with a hidden Key column
  ''' and one visible text column headed by the info object's display text.
  ''' </summary>
  Private Sub BindToGrid(ByVal cDataGrid As DataGrid, _
                         ByVal iInfoObject As ISelInfoObject, _
                         ByVal iCollection As QDcCollectionBase, _
                         ByVal iCollectionName As String)
    Dim lDGTSTyle As DataGridTableStyle
    Dim lDGTextBox As DataGridTextBoxColumn
    Dim lDGTextBoxHidden As DataGridTextBoxColumn
    ' An empty data member binds the collection itself as the grid's list.
    cDataGrid.SetDataBinding(iCollection, "")

    lDGTSTyle = New DataGridTableStyle
    ' The grid applies this style only when its MappingName matches the name it uses for the bound
    ' list, so iCollectionName must match that name.
    lDGTSTyle.MappingName = iCollectionName

    lDGTextBoxHidden = New DataGridTextBoxColumn
    lDGTextBoxHidden.MappingName = "Key"
    ' Width 0 keeps Key bound in the style but invisible, leaving TextSelector as the only column
    ' the user sees.
    lDGTextBoxHidden.Width = 0

    lDGTextBox = New DataGridTextBoxColumn
    lDGTextBox.HeaderText = QDgGlobal.GetDisplayText(iInfoObject.TechName, _
                                                     iInfoObject.LongText, _
                                                     QDeTechnicalNamePresentation.Nil)
    lDGTextBox.MappingName = "TextSelector"
    ' The text column fills the grid's remaining width. For example, a grid 300 wide with a row
    ' header of 35 gives 300 - 35 - 5 = 260.
    lDGTextBox.Width = cDataGrid.Width - lDGTSTyle.RowHeaderWidth - 5

    ' Clearing the column styles and then the grid's table styles keeps repeated calls on the same
    ' grid from stacking old styles or mapping names.
    lDGTSTyle.GridColumnStyles.Clear()
    lDGTSTyle.GridColumnStyles.Add(lDGTextBoxHidden)
    lDGTSTyle.GridColumnStyles.Add(lDGTextBox)
    cDataGrid.TableStyles.Clear()
    cDataGrid.TableStyles.Add(lDGTSTyle)

    ' Stops the grid from navigating into child relations, so the flat value list stays on screen.
    cDataGrid.AllowNavigation = False
  End Sub

  ' 
  '   Control for values
  ' 
  ReadOnly Property SupportsValues( _
      ) As SELTSupport _
    Implements ISelGetMetaData.SupportsValues
    Get
      ' Values are delivered by this class through LoadValues and Values, not fetched by the
      ' Selector from a server.
      Return SELTSupport.seSELT_SUP_CLIENT
    End Get
  End Property

  Public Sub LoadValues( _
      ByVal iInfoObject As ISelInfoObject, _
      ByVal iSelectionConditions As ISelSelectionConditions, _
      ByVal iSelectedAttributes As ISelAttributes, _
      Optional iReturnValues As Boolean = False) _
    Implements ISelGetMetaData.LoadValues
    Dim lCharacteristic As QDbCharacteristic
    lCharacteristic = QDgGlobal.InfoObjects(iInfoObject.TechName)
    ' GetValues(False) fills the characteristic's Values before they are read on the next line.
    ' The selection conditions, selected attributes and iReturnValues are not passed on, so they
    ' do not narrow what is loaded here.
    lCharacteristic.GetValues(False)
    mValues = lCharacteristic.Values
  End Sub

  ''' <summary>
  ''' Set only by LoadValues and Nothing before its first call; each call replaces it, so it holds
  ''' the values of the info object loaded last.
  ''' </summary>
  Private mValues As ISelSelectionValues

  ReadOnly Property Values( _
      ) As ISelSelectionValues _
    Implements ISelGetMetaData.Values
    Get
      Values = mValues
    End Get
  End Property

  Public Sub BindValues( _
      ByVal cDataGrid As DataGrid, _
      ByVal iInfoObject As ISelInfoObject) _
    Implements ISelGetMetaData.BindValues
    ' Binds the stored Values rather than values fetched for iInfoObject, so the grid shows
    ' whatever the last LoadValues call loaded; iInfoObject only supplies the column header.
    BindToGrid(cDataGrid, iInfoObject, Values, "QDcValue")
  End Sub

  ''' <summary>
  ''' Returns False for any name; values reach the Selector only through LoadValues.
  ''' </summary>
  Public Function FetchValues(iInfoObjectName As String) As Boolean Implements ISelGetMetaData.FetchValues
    Return False
  End Function

  Public Function MergeValues() As Boolean Implements ISelGetMetaData.MergeValues
    Return False
  End Function
  ''' <summary>
  ''' The Selector is told not to call the loaders from another thread.
  ''' </summary>
  ReadOnly Property SupportsThreading() As Boolean Implements ISelGetMetaData.SupportsThreading

    ' Parallel loading is not yet supported,
    ' Loading is synchron in the user interface thread
    Get
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Variables are reported as client-side, to be served by LoadVariables and Variables.
  ''' </summary>
  Public ReadOnly Property SupportsVariables As SELTSupport _
      Implements ISelGetMetaData.SupportsVariables
    Get
      ' Control for variables
      SupportsVariables = SELTSupport.seSELT_SUP_CLIENT
    End Get
  End Property

  Public Function CreateNewVariable() As ISelVariable Implements ISelGetMetaData.CreateNewVariable
    ' Each call returns a new QDbVariable; this class keeps no reference to it.
    CreateNewVariable = New QDbVariable
  End Function

  Public Sub LoadVariables( _
   ByVal iInfoObject As ISelInfoObject) _
    Implements ISelGetMetaData.LoadVariables
    Dim lCharacteristic As QDbCharacteristic
    lCharacteristic = QDgGlobal.InfoObjects(iInfoObject.TechName)
    ' GetVariables(False) is called before reading Variables, the same order LoadValues uses for
    ' values.
    lCharacteristic.GetVariables(False)
    mVariables = lCharacteristic.Variables
  End Sub

  ''' <summary>
  ''' Nothing until LoadVariables runs; each call overwrites it with the variables of the latest
  ''' info object.
  ''' </summary>
  Private mVariables As ISelVariables
  Public ReadOnly Property Variables As ISelVariables Implements ISelGetMetaData.Variables
    Get
      Variables = mVariables
    End Get
  End Property

  ''' <summary>
  ''' Offline mode takes precedence: with IsOfflineMode True the result is NONE whatever IsPreApollo
  ''' says, and SERVER is returned only when both flags are False. History, settings, search,
  ''' hierarchy nodes, hierarchy search and validations use the same test.
  ''' </summary>
  Public ReadOnly Property SupportsFavourites _
      As SELTSupport Implements ISelGetMetaData.SupportsFavourites
    Get
      ' Control for favorites
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  Public Sub LoadFavourites( _
      ByVal cInfoObject As ISelInfoObject, _
      ByVal iSelConditions() _
        As SELPersFilterCondition, _
      Optional ByVal iValueSetType As String = "F") _
    Implements ISelGetMetaData.LoadFavourites

  End Sub

  Public Sub SaveFavourites( _
      ByVal iInfoObject As ISelInfoObject, _
      Optional ByVal iValueSetType As String = "F") _
    Implements ISelGetMetaData.SaveFavourites

  End Sub

  Public Sub SaveUserFavourites( _
                    ByVal iInfoObject As ISelInfoObject, _
                    ByVal iPersonalValues As ISelPersonalValues, _
                    ByVal iValueSetId As String, _
                    ByVal iValueSetText As String) _
                Implements ISelGetMetaData.SaveUserFavourites
    ' Do nothing.
  End Sub

  Public Sub DeleteFavourites( _
   ByVal iInfoObject As ISelInfoObject, _
                      ByVal iDeleteValues As ISelPersonalValues, _
                      Optional ByVal iValueSetType As String = "F", Optional ByVal iValueSetId As String = Nothing) _
                 Implements ISelGetMetaData.DeleteFavourites
    ' Do nothing.

  End Sub

  ''' <summary>
  ''' Returns Nothing in every mode, so the Selector gets no favourites list from this class.
  ''' </summary>
  ReadOnly Property Favourites _
      As ISelPersonalValues Implements ISelGetMetaData.Favourites
    Get
      ' Control for favorites
      Return Nothing
    End Get
  End Property

  Public Function LoadFavouriteChildren(ByVal cInfoObject As ISelInfoObject, _
                                        ByVal iSelConditions() As SELPersFilterCondition, _
                                        ByVal iValueSetId As String) _
                              As ISelPersonalValues Implements ISelGetMetaData.LoadFavouriteChildren
    Return Nothing
  End Function

  ' Control for history 
  ReadOnly Property SupportsHistory _
      As SELTSupport Implements ISelGetMetaData.SupportsHistory
    Get
      ' History follows the same offline and pre-Apollo rule as favourites.
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  Public Sub LoadHistory( _
      ByVal cInfoObject As ISelInfoObject, _
      ByVal iSelConditions() As SELPersFilterCondition, Optional ByVal bFlagAllowContainsPattern As Boolean = False) _
    Implements ISelGetMetaData.LoadHistory
  End Sub

  Public Sub SaveHistory( _
              ByVal iInfoObject As ISelInfoObject) _
          Implements ISelGetMetaData.SaveHistory

  End Sub

  ReadOnly Property History _
      As ISelPersonalValues Implements ISelGetMetaData.History
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' NONE in every mode, which matches the hierarchy history loaders and savers below, whose bodies
  ''' do nothing.
  ''' </summary>
  ReadOnly Property SupportsHierHistory _
      As SELTSupport Implements ISelGetMetaData.SupportsHierHistory
    Get
      Return SELTSupport.seSELT_SUP_NONE
    End Get
  End Property

  ReadOnly Property HierHistory _
      As ISelPersonalValues Implements ISelGetMetaData.HierHistory
    Get
      Return Nothing
    End Get
  End Property

  Public Sub LoadHierHistory( _
                     ByVal cInfoObject As ISelInfoObject, _
                     ByVal iHierarchy As ISelHierarchy, _
                     ByVal iSelConditions() As SELPersFilterCondition) _
                  Implements ISelGetMetaData.LoadHierHistory
    ' Do nothing, history for hierarcies is not supported by Query Designer.
  End Sub

  Public Sub SaveHierHistory( _
                      ByVal iInfoObject As ISelInfoObject, _
                      ByVal iHierarchy As ISelHierarchy) _
                  Implements ISelGetMetaData.SaveHierHistory
    ' Do nothing, history for hierarcies is not supported by Query Designer.
  End Sub

  ''' <summary>
  ''' Settings support uses the same offline and pre-Apollo test even though LoadSettings loads
  ''' nothing.
  ''' </summary>
  ReadOnly Property SupportsSettings _
      As SELTSupport Implements ISelGetMetaData.SupportsSettings
    Get
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  ' Query Designer cannot retrieve settings.
  ' In using web dynpro, settings loading is postponed
  ' when the user presses F4 for value help. In using 
  ' selector API, settings loading is performed immediately 
  ' when the dialog selector is brought up. In our opinion, 
  ' this will cause performance issues since each time 
  ' when the user presses F4, the metadata and master 
  ' data of all laying info objects in the selector dialog
  ' will be fetched immediately. Therefore, we choose no 
  ' to implement this feature for delivery.

  ' Therefore, features like "Current User's Last Settings", 
  ' "Other User's Last settings", "Quick Views Settings"
  ' are not supported.
  Public Sub LoadSettings( _
      ByVal cInfoObject As ISelInfoObject) _
    Implements ISelGetMetaData.LoadSettings
  End Sub

  Public Sub SaveSettings( _
     ByVal iInfoObject As ISelInfoObject) _
    Implements ISelGetMetaData.SaveSettings

  End Sub


  ' Control for attributes
  ReadOnly Property SupportsAttributes _
      As SELTSupport Implements ISelGetMetaData.SupportsAttributes
    Get
      ' Customer independent attributes are not included in Query Designer. 
      ' Therefore, "Other Sort-relevant Attributes" and "Display Properites"
      ' are not supported by Query Designer.
      Return SELTSupport.seSELT_SUP_NONE
    End Get
  End Property

  ''' <summary>
  ''' Search is reported as server-side only on servers that are neither offline nor flagged
  ''' pre-Apollo.
  ''' </summary>
  ReadOnly Property SupportsSearch _
      As SELTSupport Implements ISelGetMetaData.SupportsSearch
    Get
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  Public Sub LoadSearchResults(ByVal iInfoObject As ISelInfoObject, _
                               ByVal iSelectionConditions As ISelSelectionConditions, _
                               ByVal iSelectedAttributes As ISelAttributes, _
                               Optional ByVal iReturnValues As Boolean = False) _
    Implements ISelGetMetaData.LoadSearchResults

  End Sub

  ''' <summary>
  ''' Returns Nothing regardless of any LoadSearchResults call.
  ''' </summary>
  ReadOnly Property SearchResults As ISelSelectionValues _
    Implements ISelGetMetaData.SearchResults
    Get
      Return Nothing
    End Get
  End Property

  ' 
  '   Control for hierarchy nodes
  ' 
  ReadOnly Property SupportsHierNodes As SELTSupport Implements ISelGetMetaData.SupportsHierNodes
    Get
      ' Hierarchy nodes follow the shared offline and pre-Apollo rule; HierNodeValues below always
      ' returns Nothing.
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  ReadOnly Property HierNodeValues As ISelHierNodeValues Implements ISelGetMetaData.HierNodeValues
    Get
      Return Nothing
    End Get
  End Property

  ' Control for hierarchy nodes based on a parent node
  Public Sub LoadChildNodes(ByVal iInfoObject As ISelInfoObject, _
                            ByVal cParentNode As ISelHierNodeValue, _
                            ByVal iSelectionConditions As ISelSelectionConditions, _
                            Optional ByVal iHierarchy As ISelHierarchy = Nothing _
                           ) Implements ISelGetMetaData.LoadChildNodes
    '
    ' do nothing
    '
  End Sub

  ' Control for hierarchy nodes based on a hierarchy
  Public Sub LoadHierNodes( _
      ByVal iInfoObject As ISelInfoObject, _
      ByVal iHierachy As ISelHierarchy, _
      ByVal iSelectionConditions As ISelSelectionConditions, _
      Optional ByVal iReturnValues As Boolean = False, _
      Optional ByVal iWithRestNodes As Boolean = False _
                          ) _
    Implements ISelGetMetaData.LoadHierNodes
    '
    'do nothing
    '
  End Sub

  ReadOnly Property SupportsHierSearch As SELTSupport Implements ISelGetMetaData.SupportsHierSearch
    Get
      ' Hierarchy search uses the same two-flag test as plain search.
      If QDgGlobal.IsOfflineMode OrElse _
              QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  ReadOnly Property HierSearchResults As ISelSelectionValues Implements ISelGetMetaData.HierSearchResults
    Get
      Return Nothing
    End Get
  End Property

  Public Sub LoadHierSearchResults(ByVal iInfoObject As ISelInfoObject, _
                                   ByVal iSelectionConditions As ISelHierSelectionConditions, _
                                   ByVal iSelectedAttributes As ISelAttributes, _
                                   ByVal iHierarchy As ISelHierarchy) Implements ISelGetMetaData.LoadHierSearchResults
  End Sub

  ReadOnly Property SupportsValidations As SELTSupport Implements ISelGetMetaData.SupportsValidations
    Get
      ' Validation support is reported with the same offline and pre-Apollo test as the other
      ' server features.
      If QDgGlobal.IsOfflineMode OrElse _
         QDgCapabilities.IsPreApollo Then
        Return SELTSupport.seSELT_SUP_NONE
      End If

      Return SELTSupport.seSELT_SUP_SERVER
    End Get
  End Property

  Public Sub ValidateHierSelections(ByVal iInfoObject As ISelInfoObject, _
                                    ByVal iHierarchy As ISelHierarchy, _
                                    ByRef iSelValues As ISelFullSelectedValues) Implements ISelGetMetaData.ValidateHierSelections

  End Sub

  Public Sub ValidateInputString(ByVal iStringValue As String, _
                                 ByVal iInfoObject As ISelInfoObject, _
                                 ByVal iHierarchy As ISelHierarchy, _
                                 ByRef eSelValues As ISelFullSelectedValues,
                                 ByRef eErrorValues As ISelFullSelectedValues, ByRef eErrorString As String) Implements ISelGetMetaData.ValidateInputString

  End Sub


  ' *** Variable support ***

  ' Variable validation method for a specified set of variables.
  Public Sub ValidateVariableValues(ByVal iVariables As ISelVariables, _
                                    ByVal iInfoObject As ISelInfoObject, _
                                    ByRef eSelValues As ISelFullSelectedValues) _
  Implements ISelGetMetaData.ValidateVariableValues

  End Sub

  ' Fill desired values with variable values
  Public Sub GetValuesForVariables(ByVal iInfoObject As ISelInfoObject, _
                                   ByVal iVariables As ISelVariables, _
                                   ByRef eSelValues As ISelFullSelectedValues) _
  Implements ISelGetMetaData.GetValuesForVariables

  End Sub

  ''' <summary>
  ''' NONE in every mode, with no dependence on offline mode or server capabilities.
  ''' </summary>
  ReadOnly Property SupportsContextFreeVariableConversion As SELTSupport Implements ISelGetMetaData.SupportsContextFreeVariableConversion
    Get
      Return SELTSupport.seSELT_SUP_NONE
    End Get
  End Property


  ''' <summary>
  ''' Sets up no state; mValues and mVariables stay Nothing until LoadValues and LoadVariables run.
  ''' </summary>
  Public Sub New()
    'default constructor.
  End Sub

End Class

' Answers feature questions about the connected backend, so callers enable a function only when
' the server supports it. Each answer comes from the shared connection returned by
' CommunicationFactory.SAPConnection: version checks delegated to CheckServerVersion, string
' comparisons of release values, or custom properties whose non-empty presence alone switches a
' feature on. Several checks also pass in offline mode or for a debug user, and a few return fixed
' values. Apart from the whitelist flag nothing is stored, so each call asks the connection again
' and follows whatever system is connected at that moment.
Imports com.sap.bi.et.Communication

Friend Class QDgCapabilities

    ''' <summary>
    ''' Set from outside through the property; while True, B4HanaMode reports Standard regardless of
    ''' the connection's value.
    ''' </summary>
    Private Shared mB4HanaPrepareModeWhitelistedToStandard As Boolean = False

    ''' <summary>
    ''' Passes the minimum version string unchanged to the connection, which does the comparison.
    ''' </summary>
    Private Shared Function ServerVersionCheck(ByVal iMinimumVersion As String) As Boolean
        Return CommunicationFactory.SAPConnection.CheckServerVersion(iMinimumVersion)
    End Function

    ''' <summary>
    ''' Two-minimum variant; both strings go to the connection's overload, which decides which one
    ''' applies.
    ''' </summary>
    Private Shared Function ServerVersionCheck(ByVal iMinimumVersion700 As String, ByVal iMinimumVersion701 As String) As Boolean
        Return CommunicationFactory.SAPConnection.CheckServerVersion(iMinimumVersion700, iMinimumVersion701)
    End Function


    Friend Shared Function IsServerRelease740orHigher() As Boolean
        ' String comparison, not numeric: characters are compared left to right, so "750" passes
        ' and "731" fails.
        Return CommunicationFactory.SAPConnection.ServerReleaseBW >= "740"
    End Function

    ''' <summary>
    ''' Reads the connection's mode, then replaces it with Standard when the whitelist flag is set.
    ''' </summary>
    Friend Shared Function B4HanaMode() As BExSAPConnection.B4HanaModeValues
        Dim lB4HanaMode As BExSAPConnection.B4HanaModeValues = CommunicationFactory.SAPConnection.B4HanaMode
        If B4HanaPrepareModeWhitelistedToStandard Then
            lB4HanaMode = BExSAPConnection.B4HanaModeValues.Standard
        End If
        Return lB4HanaMode
    End Function

    ' checks, if OSS note for whitelisting the new table format information is available in the backend system
    Public Shared Property B4HanaPrepareModeWhitelistedToStandard() As Boolean
        Get
            Return mB4HanaPrepareModeWhitelistedToStandard
        End Get
        Set(ByVal value As Boolean)
            mB4HanaPrepareModeWhitelistedToStandard = value
        End Set
    End Property

    ' check wheter a capability is available - this is implemented at the R3 system
    Private Shared Function ServerReleaseCheck(ByVal iCustomPropertyName As String) As Boolean
        'return values of QD_<capability>:
        '   multiple values possible, separated by comma, can include:
        '       mask with '+':  Jun08+   the whole version was released in June 2008 and contains the capability
        '       full release:   702      BW 3.5 for ABAP 7.02 contains the capability 
        Dim lVersions As String = CommunicationFactory.SAPConnection.CustomPropertyGet(iCustomPropertyName)
        'SYSTEM_RELEASE contains the information about the full release version of the connected system: e.g. 702
        Dim lInstalledVersion As String = CommunicationFactory.SAPConnection.CustomPropertyGet("SYSTEM_RELEASE")


        ' Both the candidate list and the installed release must be non-empty; otherwise the
        ' result stays False.
        Dim lResult As Boolean = False
        If lVersions <> "" AndAlso lInstalledVersion <> "" Then
            ' Each comma-separated candidate is tried in turn until one matches.
            Dim lCandidates() As String = lVersions.Split(CChar(","))

            Dim i As Integer = -1
            Do
                i += 1
                Dim lCandidate As String = lCandidates(i)
                ' The last candidate is decided by a plain string comparison, installed >=
                ' candidate, whether or not it ends in '+', and ends the loop either way.
                If i = (lCandidates.Length - 1) Then
                    lResult = (lInstalledVersion >= lCandidate)
                    Exit Do
                End If

                ' A '+' candidate matches only when the first two characters agree and the
                ' installed release is not below the candidate without its '+'. Example: installed
                ' "731", candidates "730+,740": both start with "73" and "731" >= "730", so the
                ' loop stops with True before "740" is checked.
                If lCandidate.EndsWith("+") Then
                    lResult = (lInstalledVersion.Substring(0, 2) = lCandidate.Substring(0, 2) AndAlso lInstalledVersion >= lCandidate.Trim(CChar("+")))
                Else
                    ' Without a '+' only an exact match counts.
                    lResult = (lInstalledVersion = lCandidate)
                End If
            Loop Until lResult = True

        End If

        Return lResult

    End Function

    Public Shared Function IsApolloBeta() As Boolean
        Return ServerVersionCheck("40")

    End Function

    Public Shared Function IsApollo() As Boolean
        Return ServerVersionCheck("70005")
    End Function

    Public Shared Function IsPreApollo() As Boolean
        Return Not IsApolloBeta()
    End Function

    Public Shared Function IsWithMultipleServerErrors() As Boolean
        Return ServerVersionCheck("30A17")
    End Function
    Public Shared Function IsWithAssociativeOperators() As Boolean
        Return ServerVersionCheck("30A16")
    End Function

    Public Shared Function IsWithSheets() As Boolean
        'Not working with OLAP
        Return False
    End Function

    Public Shared Function IsUnitConversion() As Boolean
        Return ServerVersionCheck("70006")
    End Function

    Public Shared Function IsEmptyFlag() As Boolean
        Return ServerVersionCheck("70008")
    End Function

    Public Shared Function IsF4QueryExec() As Boolean
        Return ServerVersionCheck("70008")
    End Function

    Public Shared Function IsSelectionDefaultTextNew() As Boolean
        Return ServerVersionCheck("70010")
    End Function

    Public Shared Function IsDrillState() As Boolean
        Return ServerVersionCheck("70010")
    End Function

    Public Shared Function IsIniviewPio() As Boolean
        Return ServerVersionCheck("70016")
    End Function

    Public Shared Function IsWithCumulatedDrilldown() As Boolean
        Return ServerVersionCheck("70024", "70121")
    End Function

    Public Shared Function IsDocumentIntegration() As Boolean
        Return ServerVersionCheck("70016")
    End Function

    Public Shared Function IsEmptyStrMemText() As Boolean
        Return ServerVersionCheck("70016")
    End Function

    Public Shared Function IsNumberInfoAvailable() As Boolean
        Return ServerVersionCheck("17", "17")
    End Function

    ''' <summary>
    ''' A server passing the 70013 check is enabled outright; one that only passes 70011 also needs
    ''' a non-empty QD_DISAGGREGATION property.
    ''' </summary>
    Public Shared Function IsDisaggregation() As Boolean
        Dim lResult As Boolean = False
        If ServerVersionCheck("70013") Then
            lResult = True
        Else
            If ServerVersionCheck("70011") Then
                lResult = (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_DISAGGREGATION") <> "")
            End If
        End If
        Return lResult
    End Function

    Public Shared Function IsDisaggregationNO2() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_DISAGGR_NO2") <> "")
    End Function

    Public Shared Function IsMultiFAGGR() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_MULTI_FAGGR") <> "")
    End Function

    Public Shared Function IsCurrentMember() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_CURRENT_MEMBER") <> "")
    End Function

    Public Shared Function IsValueAddedOnlyToExpandedNode() As Boolean
        Return True
    End Function
    Public Shared Function IsInterface740InUse() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_740_INTERFACE") <> "")
    End Function

    Public Shared Function IsVariableInCharacteristicDescriptionAllowed() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_VAR_IN_CHAR_DESCR") <> "")
    End Function

    Public Shared Function IsBudgeting() As Boolean
        ' Same custom property as the 70011 branch of IsDisaggregation, but with no version check.
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_DISAGGREGATION") <> "")
    End Function

    Public Shared Function IsNewPropertyDefaultValue() As Boolean
        Return ServerVersionCheck("24", "20")
    End Function

    Public Shared Function IsPropertyPrio_3x() As Boolean
        Return False
    End Function

    Public Shared Function IsPropertyPrio_New() As Boolean
        Return ServerVersionCheck("70016")
    End Function

    Public Shared Function IsFilterWithSortInfo() As Boolean
        Dim lResult As Boolean = False
        ' Offline mode or the custom property only matters once the two-version check passes.
        If ServerVersionCheck("ZZ", "19") Then
            lResult = QDgGlobal.IsOfflineMode OrElse (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_FILTER_SORT") <> "")
        End If
        Return lResult
    End Function
    ''' <summary>
    ''' OrElse short-circuits, so in offline mode the backend is not asked.
    ''' </summary>
    Public Shared Function IsInverseFormula() As Boolean
        Return QDgGlobal.IsOfflineMode OrElse _
        ServerReleaseCheck("QD_INVERSE_FORMULA")
    End Function
    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so the content-system test only qualifies the
    ''' QD_SWITCH_ENABLED test; offline mode or a debug user alone is enough.
    ''' </summary>
    Public Shared Function IsSwitchVisible() As Boolean
        Return QDgGlobal.IsOfflineMode OrElse _
            QDgDebug.IsDebugUser OrElse _
            (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_SWITCH_ENABLED") <> "") AndAlso _
            CommunicationFactory.SAPConnection.BWIsContentSystem
    End Function

    Public Shared Function WithActualDataProperty() As Boolean
        ' The current provider's info objects are only searched when the release check passes, and
        ' both must hold.
        Return ServerReleaseCheck("QD_ACTUAL_DATA") AndAlso QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.All).Contains(QDmMetaBase.MetaActualData)
    End Function

    Public Shared Function WithNLSProperty() As Boolean
        Return ServerReleaseCheck("QD_ADD_NLS") AndAlso QDbInfoProvider.CurrentInfoProvider.InfoObjects(QDeInfoObjectFilter.All).Contains(QDmMetaBase.MetaAddNLS)
    End Function

    Public Shared Function WithEasyQuery() As Boolean
        Return QDgGlobal.IsOfflineMode OrElse (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_EASY_QUERY") <> "")
    End Function

    Public Shared Function WithODATA() As Boolean
        Return CommunicationFactory.SAPConnection.CustomPropertyGet("QD_NATIVE_ODATA") <> ""
    End Function

    Public Shared Function HierarchySuppressPostableNodesEnableDefault() As Boolean
        Return True
    End Function

    Public Shared Function IsStructureVariableDynamic() As Boolean
        Return CommunicationFactory.SAPConnection.CustomPropertyGet("QD_STRUCTURE_VAR_DYN") <> ""
    End Function

    Public Shared Function IsStructureVariableStatic() As Boolean
        Return IsStructureVariableDynamic() AndAlso CommunicationFactory.SAPConnection.CustomPropertyGet("QD_STRUCTURE_VAR_STA") <> "" AndAlso (1 = 2)
    End Function

    Public Shared Function IsInverseFormulaV2() As Boolean
        Return QDgGlobal.IsOfflineMode OrElse _
        ServerReleaseCheck("QD_INVERSE_FORMULA_2")
    End Function

    Public Shared Function IsAggrExcMedianAvailable() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_AGGR_EXC_MEDIAN") <> "")
    End Function

    Public Shared Function IsAggrExcSlopeAvailable() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_AGGR_EXC_SLOPE") <> "")
    End Function

    Public Shared Function IsAggrExcYInterceptAvailable() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_AGGR_EXC_YINTER") <> "")
    End Function

    Public Shared Function IsAggrExcCorrelationCoefficientAvailable() As Boolean
        Return (CommunicationFactory.SAPConnection.CustomPropertyGet("QD_AGGR_EXC_CORRCOEF") <> "")
    End Function

    ''' <summary>
    ''' An attached debugger is enough; otherwise a non-blank Table2Html value under the current
    ''' user's QueryDesigner registry key enables it. A missing key or value leaves False, and the
    ''' Finally block closes the key even if reading throws.
    ''' </summary>
    Public Shared Function IsTable2HtmlAllowed() As Boolean
        Dim lResult As Boolean = False
        Dim lRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        lResult = System.Diagnostics.Debugger.IsAttached
        If Not lResult Then
            Try
                lRegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\QueryDesigner")
                If lRegistryKey IsNot Nothing Then
                    If lRegistryKey.GetValue("Table2Html") IsNot Nothing Then
                        If CStr(lRegistryKey.GetValue("Table2Html")).Trim <> "" Then
                            lResult = True
                        End If
                    End If
                End If
            Finally
                If lRegistryKey IsNot Nothing Then
                    lRegistryKey.Close()
                End If
            End Try
        End If

        Return lResult
    End Function

    Public Shared Function IsTechnicalNamePresentationUID() As Boolean
        ' Technical name presentation is a temporary presentation option which can be used to display
        ' technical element names within the UID for debugging purposes.
        ' This feautre is enabled for QueryDesigner debug users.
        Return QDgDebug.IsDebugUser
    End Function

    ''' <summary>
    ''' Max returns the ComponentGetWithFrontendVersion constant.
    ''' </summary>
    Public Class FrontendVersion
        Public Shared ReadOnly Property Max() As String
            Get
                Return ComponentGetWithFrontendVersion
            End Get
        End Property
        Public Const ComponentGetWithFrontendVersion As String = "70018"
    End Class

End Class

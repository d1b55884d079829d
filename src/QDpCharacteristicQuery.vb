' Provides the characteristic chosen for an exception cell restriction, offering only the
' characteristics that belong to the owning restriction's exception. ValuesAllowed loads the full
' characteristic metadata and copies across just the matching entries by name. For any other kind
' of owner the returned list stays empty.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpCharacteristicQuery
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Query property for characteristic query property.
''' </summary>
   ''' <remarks>
   ''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpCharacteristicQuery

	Inherits QDpString

	Private Const cPropertyName As String = "CharacteristicQuery"
	Public Const Nil As String = ""

#Region "Construction"

	''' <summary>
	''' Marks the value list as restricted; both constructors call this after the base constructor
	''' has run.
	''' </summary>
	Private Sub Init()
		pValuesAllowedRestricted = True
	End Sub

	Public Sub New(ByVal iOwner As IQDNamedObject)
		MyBase.New(iOwner, cPropertyName)

		Init()
	End Sub

	Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
		MyBase.New(iOwner, iPropertyName)

		Init()
	End Sub

#End Region

#Region "Read Operations"

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Return the allowed values
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Overrides Function ValuesAllowed() As QDcValue

           Dim mTemp As QDmCharacteristic = QDmMetaBase.MetaCharacteristic
           Dim iReturn As New QDcValue(mTemp, QDgGlobal.DisplayClassAndMethod)
           Dim mExceptionCellRestriction As QDbExceptionCellRestriction = Nothing
           Dim iCharacteristic As QDbCharacteristic = Nothing

           ' The full list must be loaded before names are looked up in mTemp.Values below.
           mTemp.GetValues(False)

           If TypeOf pOwner Is QDbExceptionCellRestriction Then
               mExceptionCellRestriction = pOwner

               'Only certain characteristics can be selected. Not all of the info provider.
               For Each iCharacteristic In mExceptionCellRestriction.Exception.Characteristics
                   ' Entries are matched by the characteristic's Name.Value, so each name on the
                   ' exception must equal a key in the loaded metadata.
                   iReturn.Add(mTemp.Values.Item(iCharacteristic.Name.Value), False)
               Next
           End If

           Return iReturn
       End Function

#End Region

   End Class

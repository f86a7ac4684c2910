Imports TEFII_NET.constants
Imports TEFII_NET.data
Imports TEFII_NET.trx

Namespace resource
	''' <summary>
	''' Makes the data provider and the device that drivers.ini names, by class name under the
	''' TEFII_NET namespace (for example device.DummyDevice). Each call makes a new object.
	''' </summary>
	Public Class TEFDrivers
		Inherits ResourceManager

		Private Shared instance As TEFDrivers

		Public Sub New()
			MyBase.New(IConstants.SOURCE_DRIVERS)
		End Sub

		Public Shared Function getInstance() As TEFDrivers
			If instance Is Nothing Then instance = New TEFDrivers
			Return instance
		End Function

		Public Function getDataProvider() As IDataProvider
			Return createDriver("dataProvider")
		End Function

		Public Function getDevice() As ITEFTrxDevice
			Return createDriver("device")
		End Function

		Private Function createDriver(ByVal pKey As String) As Object
			Return Activator.CreateInstance(Type.GetType("TEFII_NET." & getAttribute(pKey), True))
		End Function

	End Class

End Namespace

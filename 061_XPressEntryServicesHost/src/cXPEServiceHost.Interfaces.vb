Imports System.ServiceModel.Description
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports XPressEntry
Imports System.Xml.Serialization
Imports Ralvaria.Utilities
Imports Ralvaria
Imports Ralvaria.RFID
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates

Partial Public Class cXPEServiceHost

	Implements IXPressEntryAPI
	Implements IXPressEntryAPICallbacks
	Implements IXPressEntryCommonAPI

	' OnUpdateUIActuateRelay QRSecurity in freedom board

End Class

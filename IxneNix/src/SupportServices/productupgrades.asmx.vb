' Client proxy for a remote SOAP service that reports upgrades for a named product and version.
' The constructor picks the endpoint from application settings, or a built-in address when the
' setting is absent, and every later call goes to Me.Url. CheckForUpgrades blocks until the reply
' arrives. BeginCheckForUpgrades and EndCheckForUpgrades split that same call so the caller can
' keep working and collect the string later.
Option Strict On
Option Explicit On 

Imports System.Xml.Serialization

Namespace SupportServices
<System.Web.Services.WebServiceBindingAttribute(Name:="ProductUpgradesSoap", [Namespace]:="http://AlreRen.com/AlreRenProductSupportServices/ProductUpgrades"),  _
 System.Diagnostics.DebuggerStepThrough(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class ProductUpgrades
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    Public Sub New()
        MyBase.New
		' A missing key yields Nothing, which selects the built-in address below; an empty string
		' still counts as present and becomes the Url.
		Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("IxneNix.SupportServices.ProductUpgrades")
        If (Not (urlSetting) Is Nothing) Then
            Me.Url = (urlSetting & "")
        Else
            Me.Url = "http://www.alreren.com/webservices/alrerenproductsupportservices/services/productupgrades/productupgrades.asmx"
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://AlreRen.com/AlreRenProductSupportServices/ProductUpgrades/CheckForUpgrades", RequestNamespace:="http://AlreRen.com/AlreRenProductSupportServices/ProductUpgrades", ResponseNamespace:="http://AlreRen.com/AlreRenProductSupportServices/ProductUpgrades", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function CheckForUpgrades(ByVal strProductName As String, ByVal strProductVersion As String) As String
        ' Arguments go in the order of the method's parameters, and the reply's string result is
        ' read from element 0 of the returned array.
        Dim results() As Object = Me.Invoke("CheckForUpgrades", New Object() {strProductName, strProductVersion})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginCheckForUpgrades(ByVal strProductName As String, ByVal strProductVersion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("CheckForUpgrades", New Object() {strProductName, strProductVersion}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Must be given the IAsyncResult that BeginCheckForUpgrades returned; it waits if that call is
    ''' still running.
    ''' </summary>
    Public Function EndCheckForUpgrades(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
End Class
End Namespace

Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

'The web reference to the Bioguiden listings service, used by BioGuidenSweden.vb: the SOAP client
'for its city and theater lookups.
Namespace BioguidenSvc

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code")>  _
    <System.Web.Services.WebServiceBindingAttribute(Name:="BioGuidenSoap", [Namespace]:="http://tempuri.org/")>  _
    Partial Public Class BioGuiden
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        '''<remarks/>
        Public Sub New()
            ' The base constructor sets up the SOAP client plumbing before this instance sets its
            ' own endpoint.
            MyBase.New()
            ' Every call on this object goes to this address, so changing it here redirects both
            ' lookups.
            Me.Url = "http://www.bioguiden.se/BioGuiden.asmx"
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCities", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCities(ByVal knownCategoryValues As String, ByVal category As String) As CascadingDropDownNameValue()
            ' Invoke sends the request by operation name, and the argument array must follow the
            ' parameter order of the declared method, because the values are matched by position.
            Dim results() As Object = Me.Invoke("GetCities", New Object() {knownCategoryValues, category})
            ' The wrapped response carries the return value as the first entry, which is cast back
            ' to the array of name/value pairs.
            Return CType(results(0), CascadingDropDownNameValue())
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetTheatreList", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTheatreList(ByVal prefixText As String, ByVal count As Integer, ByVal contextKey As String) As String()
            ' The three arguments go in declared order, with count sent as an Integer rather than
            ' text.
            Dim results() As Object = Me.Invoke("GetTheatreList", New Object() {prefixText, count, contextKey})
            ' The first result entry holds the returned array of theatre names, and the cast fails
            ' if it is not a String array.
            Return CType(results(0), String())
        End Function
    End Class

    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Partial Public Class CascadingDropDownNameValue

        '''<remarks/>
        Public name As String

        '''<remarks/>
        Public value As String

        '''<remarks/>
        Public isDefaultValue As Boolean
    End Class
End Namespace

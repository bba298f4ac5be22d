' Web service client for the Exchange Web Services operations FindPeople and GetPersona (SOAP 1.1, document/literal),
' with the request, response and persona types those two operations carry.
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace EWS_WebService

    ''' <summary>
    ''' Holds the two XML namespaces used throughout. M is the messages schema, which carries the
    ''' operation bodies and response wrappers. T is the shared types schema that the data classes
    ''' below belong to.
    ''' </summary>
    Friend NotInheritable Class Ns
        Friend Const M As String = "http://schemas.microsoft.com/exchange/services/2006/messages"
        Friend Const T As String = "http://schemas.microsoft.com/exchange/services/2006/types"
    End Class

    <WebServiceBinding(Name:="ExchangeServiceBinding", [Namespace]:=Ns.M),
     XmlInclude(GetType(BaseRequestType)), XmlInclude(GetType(ResponseMessageType))>
    Partial Public Class ExchangeServiceBinding
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Sent as a SOAP header on both operations. The SoapHeader attributes below find this
        ''' field by its name as a string, so renaming it breaks the header binding.
        ''' </summary>
        Public RequestServerVersionValue As RequestServerVersion

        ''' <summary>
        ''' Bare parameter style writes the FindPeopleType object directly as the FindPeople body
        ''' element, with no wrapper. Invoke looks up this method's attributes by the name passed to
        ''' it, so that string must match the method name. The first element of the result array is
        ''' the deserialized response.
        ''' </summary>
        <SoapHeader("RequestServerVersionValue"),
         SoapDocumentMethod(Ns.M & "/FindPeople", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function FindPeople(<XmlElement("FindPeople", [Namespace]:=Ns.M)> ByVal FindPeople1 As FindPeopleType) As <XmlElement("FindPeopleResponse", [Namespace]:=Ns.M)> FindPeopleResponseMessageType
            Dim results() As Object = Me.Invoke("FindPeople", New Object() {FindPeople1})
            Return CType(results(0), FindPeopleResponseMessageType)
        End Function

        ''' <summary>
        ''' Same pattern as FindPeople, but the response element expected here is
        ''' GetPersonaResponseMessage, not GetPersonaResponse.
        ''' </summary>
        <SoapHeader("RequestServerVersionValue"),
         SoapDocumentMethod(Ns.M & "/GetPersona", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function GetPersona(<XmlElement("GetPersona", [Namespace]:=Ns.M)> ByVal GetPersona1 As GetPersonaType) As <XmlElement("GetPersonaResponseMessage", [Namespace]:=Ns.M)> GetPersonaResponseMessageType
            Dim results() As Object = Me.Invoke("GetPersona", New Object() {GetPersona1})
            Return CType(results(0), GetPersonaResponseMessageType)
        End Function
    End Class

    ''' <summary>
    ''' Serialized as a header element in the types namespace, with Version written as an attribute
    ''' rather than a child element.
    ''' </summary>
    <XmlType(AnonymousType:=True, [Namespace]:=Ns.T), XmlRoot([Namespace]:=Ns.T, IsNullable:=False)>
    Public Class RequestServerVersion
        Inherits SoapHeader
        <XmlAttribute> Public Version As ExchangeVersionType
    End Class

    ''' <summary>
    ''' Member names are written as the attribute text unchanged, so Exchange2013_SP1 is sent as
    ''' that exact string.
    ''' </summary>
    <XmlType([Namespace]:=Ns.T)>
    Public Enum ExchangeVersionType
        Exchange2013
        Exchange2013_SP1
    End Enum

    ''' <summary>
    ''' The XmlInclude attributes tell the serializer about both request subclasses, so it can
    ''' handle them where this base type is declared.
    ''' </summary>
    <XmlInclude(GetType(FindPeopleType)), XmlInclude(GetType(GetPersonaType)), XmlType([Namespace]:=Ns.M)>
    Public MustInherit Class BaseRequestType
    End Class

    <XmlType([Namespace]:=Ns.M)>
    Public Class FindPeopleType
        Inherits BaseRequestType
        ''' <summary>
        ''' XmlSerializer writes these fields as child elements in declaration order, so reordering
        ''' them changes the element order of the request.
        ''' </summary>
        Public PersonaShape As PersonaResponseShapeType
        Public IndexedPageItemView As IndexedPageViewType
        Public ParentFolderId As TargetFolderIdType
    End Class

    <XmlType([Namespace]:=Ns.M)>
    Public Class GetPersonaType
        Inherits BaseRequestType
        Public PersonaId As ItemIdType
    End Class

    <XmlType([Namespace]:=Ns.M)>
    Public Class BaseResponseMessageType
        <XmlArrayItem("ResponseMessage", IsNullable:=False)> Public ResponseMessages As ResponseMessageType()
    End Class

    ''' <summary>
    ''' ResponseClass is read from an attribute, while MessageText and ResponseCode are child
    ''' elements. XmlInclude lets the two operation-specific subclasses deserialize where this base
    ''' type is expected, as in ResponseMessages.
    ''' </summary>
    <XmlInclude(GetType(FindPeopleResponseMessageType)), XmlInclude(GetType(GetPersonaResponseMessageType)), XmlType([Namespace]:=Ns.M)>
    Public Class ResponseMessageType
        Public MessageText As String
        Public ResponseCode As String
        <XmlAttribute> Public ResponseClass As ResponseClassType
    End Class

    <XmlType([Namespace]:=Ns.M)>
    Public Class FindPeopleResponseMessageType
        Inherits ResponseMessageType
        <XmlArrayItem("Persona", [Namespace]:=Ns.T, IsNullable:=False)> Public People As PersonaType()
        Public TotalNumberOfPeopleInView As Integer
        ''' <summary>
        ''' XmlSerializer sets this to True only when the element was present. When it is False,
        ''' TotalNumberOfPeopleInView stays 0, so a 0 alone cannot tell an empty view from a missing
        ''' count.
        ''' </summary>
        <XmlIgnore> Public TotalNumberOfPeopleInViewSpecified As Boolean
    End Class

    <XmlType([Namespace]:=Ns.M)>
    Public Class GetPersonaResponseMessageType
        Inherits ResponseMessageType
        Public Persona As PersonaType
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Enum ResponseClassType
        Success
        Warning
        [Error]
    End Enum

    <XmlType([Namespace]:=Ns.T)>
    Public Class PersonaResponseShapeType
        Public BaseShape As DefaultShapeNamesType
        ''' <summary>
        ''' Each entry is written as a FieldURI element. Only PathToUnindexedFieldType has an
        ''' element mapping here.
        ''' </summary>
        <XmlArrayItem("FieldURI", GetType(PathToUnindexedFieldType), IsNullable:=False)> Public AdditionalProperties As BasePathToElementType()
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Enum DefaultShapeNamesType
        IdOnly
        [Default]
        AllProperties
    End Enum

    <XmlInclude(GetType(PathToUnindexedFieldType)), XmlType([Namespace]:=Ns.T)>
    Public MustInherit Class BasePathToElementType
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class PathToUnindexedFieldType
        Inherits BasePathToElementType
        ''' <summary>
        ''' Written as the XmlEnum text of the value; for example, personaGivenName is sent as
        ''' persona:GivenName.
        ''' </summary>
        <XmlAttribute> Public FieldURI As UnindexedFieldURIType
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Enum UnindexedFieldURIType
        <XmlEnum("persona:Title")> personaTitle
        <XmlEnum("persona:Departments")> personaDepartments
        <XmlEnum("persona:GivenName")> personaGivenName
        <XmlEnum("persona:Surname")> personaSurname
        <XmlEnum("persona:Attributions")> personaAttributions
        <XmlEnum("persona:CompanyName")> personaCompanyName
        <XmlEnum("persona:OfficeLocations")> personaOfficeLocations
        <XmlEnum("persona:WorkCity")> personaWorkCity
    End Enum

    <XmlInclude(GetType(IndexedPageViewType)), XmlType([Namespace]:=Ns.T)>
    Public MustInherit Class BasePagingType
        <XmlAttribute> Public MaxEntriesReturned As Integer
        ''' <summary>
        ''' The MaxEntriesReturned attribute is written only when this is True. Leaving it False
        ''' drops the limit from the request even if MaxEntriesReturned was set.
        ''' </summary>
        <XmlIgnore> Public MaxEntriesReturnedSpecified As Boolean
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class IndexedPageViewType
        Inherits BasePagingType
        ''' <summary>
        ''' Offset and BasePoint have no Specified flag, so both are always written; if left unset,
        ''' they go out as 0 and Beginning.
        ''' </summary>
        <XmlAttribute> Public Offset As Integer
        <XmlAttribute> Public BasePoint As IndexBasePointType
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Enum IndexBasePointType
        Beginning
        [End]
    End Enum

    <XmlType([Namespace]:=Ns.T)>
    Public Class TargetFolderIdType
        ''' <summary>
        ''' Holds either an AddressListIdType or a DistinguishedFolderIdType. The serializer picks
        ''' the AddressListId or DistinguishedFolderId element name from the runtime type of the
        ''' object.
        ''' </summary>
        <XmlElement("AddressListId", GetType(AddressListIdType)),
         XmlElement("DistinguishedFolderId", GetType(DistinguishedFolderIdType))>
        Public Item As Object
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class AddressListIdType
        <XmlAttribute> Public Id As String
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class DistinguishedFolderIdType
        <XmlAttribute> Public Id As String
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class ItemIdType
        <XmlAttribute> Public Id As String
        <XmlAttribute> Public ChangeKey As String
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class EmailAddressType
        Public Name As String
        Public EmailAddress As String
        Public RoutingType As String
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class PersonaType
        Public PersonaId As ItemIdType
        ''' <summary>
        ''' The element is named PersonaType, and the XmlElement attribute ties this differently
        ''' named field to it.
        ''' </summary>
        <XmlElement("PersonaType")> Public PersonaType1 As String
        Public DisplayName As String
        Public EmailAddress As EmailAddressType
        Public ImAddress As String
        Public WorkCity As String
        Public GivenName As String
        Public Surname As String
        Public CompanyName As String
        Public Title As String
        Public Department As String
        ''' <summary>
        ''' Each array is read from a wrapper element holding repeated items of the named element.
        ''' An absent wrapper leaves the field Nothing.
        ''' </summary>
        <XmlArrayItem("Attribution", IsNullable:=False)> Public Attributions As PersonaAttributionType()
        <XmlArrayItem("StringAttributedValue", IsNullable:=False)> Public Departments As StringAttributedValueType()
        <XmlArrayItem("StringAttributedValue", IsNullable:=False)> Public OfficeLocations As StringAttributedValueType()
        <XmlArrayItem("StringAttributedValue", IsNullable:=False)> Public AssistantNames As StringAttributedValueType()
        <XmlArrayItem("PhoneNumberAttributedValue", IsNullable:=False)> Public BusinessPhoneNumbers As PhoneNumberAttributedValueType()
        <XmlArrayItem("PhoneNumberAttributedValue", IsNullable:=False)> Public MobilePhones As PhoneNumberAttributedValueType()
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class PersonaAttributionType
        Public Id As String
        Public SourceId As ItemIdType
        Public DisplayName As String
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class StringAttributedValueType
        Public Value As String
        ''' <summary>
        ''' These attributions are plain strings, one per Attribution element, unlike the
        ''' PersonaAttributionType objects in PersonaType.Attributions.
        ''' </summary>
        <XmlArrayItem("Attribution", IsNullable:=False)> Public Attributions As String()
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class PhoneNumberAttributedValueType
        Public Value As PersonaPhoneNumberType
        <XmlArrayItem("Attribution", IsNullable:=False)> Public Attributions As String()
    End Class

    <XmlType([Namespace]:=Ns.T)>
    Public Class PersonaPhoneNumberType
        ''' <summary>
        ''' Number and Type are both kept as raw strings, with no parsing of the phone number.
        ''' </summary>
        Public Number As String
        Public Type As String
    End Class

End Namespace

' Carries a server name, URI, certificate bytes and a flag as a WCF data contract, serialized by
' DataContractSerializer rather than protobuf.
Imports System.Runtime.Serialization

<DataContract(Namespace:="http://automation.example/DataService")>
Friend Class ServerInfo

    ''' <summary>
    ''' With no explicit Order, members serialize alphabetically.
    ''' </summary>
    <DataMember()> Friend Property ServerName As String
    <DataMember()> Friend Property ServerUri As String
    <DataMember()> Friend Property ServerCertificate As Byte()
    <DataMember()> Friend Property WCFFastEnabled As Boolean

End Class

Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.ServiceModel

''' <summary>
''' Supplies fixed host, port and service-name strings; each function returns a constant.
''' </summary>
Public Class sharedFunctions
    Public Shared Function getLocalHostAdr() As String
        Return "localhost"
    End Function
    Public Shared Function getPort() As String
        Return "8000"
    End Function

    Public Shared Function getServiceName() As String
        Return "ZalmeVel"
    End Function
End Class

''' <summary>
''' Only members marked DataMember are serialized; the backing fields travel through the two
''' properties.
''' </summary>
<DataContract()> _
Public Class DataContract1
    Private m_firstName As String
    <DataMember()> _
    Public Property FirstName() As String
        Get
            Return Me.m_firstName
        End Get
        Set(ByVal value As String)
            Me.m_firstName = value
        End Set
    End Property

    Private m_lastName As String
    <DataMember()> _
    Public Property LastName() As String
        Get
            Return Me.m_lastName
        End Get
        Set(ByVal value As String)
            Me.m_lastName = value
        End Set
    End Property

End Class

''' <summary>
''' Each OperationContract member is exposed as a service operation; ZalmeVel implements this
''' contract.
''' </summary>
<ServiceContract()> _
Public Interface iZalmeVel

    <OperationContract()> _
    Function MyOperation1(ByVal myValue As String) As String

    <OperationContract()> _
    Function MyOperation2(dataContractValue As DataContract1) As String

    <OperationContract()> _
    Function HelloWorld(ByVal str As String) As String

    ''' <summary>
    ''' ByRef parameters of a service operation are sent back to the caller, so log lines the
    ''' service adds reach the client.
    ''' </summary>
    <OperationContract()> _
    Function initAdobeObj(Optional ByRef LogFileLines As Collection = Nothing) As Boolean

    <OperationContract()> _
    Function finalizeObj(Optional ByRef LogFileLines As Collection = Nothing) As Boolean

    ''' <summary>
    ''' FileNames is ByRef as well, so the list is returned to the caller together with the Boolean.
    ''' </summary>
    <OperationContract()> _
    Function concatenatePdfDocuments(ByRef FileNames As SortedList(Of String, String), DestFileName As String) As Boolean

    <OperationContract()> _
    Function rotateDocument(SourceFileName As String, DestFileName As String) As Boolean

End Interface

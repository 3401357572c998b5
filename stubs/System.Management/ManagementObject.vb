' Stand-in for WMI's System.Management, which Mono doesn't implement: the members that ralsalia calls.
' It answers from the text file that the environment variable WMI_DATA names, read at each call,
' one fact a line: object<TAB>name<TAB>value.
Imports System.IO

Public Class ManagementObject

    Protected ReadOnly ObjectName As String

    Public Sub New(ByVal path As String)
        ObjectName = path
    End Sub

    'the values of the lines named name, of the object objectName or of any object when it is Nothing
    Protected Shared Function Values(ByVal objectName As String, ByVal name As String) As List(Of String)
        Dim found As New List(Of String)
        For Each line As String In File.ReadAllLines(Environment.GetEnvironmentVariable("WMI_DATA"))
            Dim fact As String() = line.Split(ControlChars.Tab)
            If fact.Length = 3 AndAlso (objectName Is Nothing OrElse fact(0) = objectName) AndAlso fact(1) = name Then
                found.Add(fact(2))
            End If
        Next
        Return found
    End Function

    Public Function GetRelated(ByVal relatedClass As String) As List(Of ManagementObject)
        Return Values(ObjectName, relatedClass).ConvertAll(Function(related) New ManagementObject(related))
    End Function

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Return Values(ObjectName, propertyName).FirstOrDefault()
        End Get
    End Property

End Class

Public Class ManagementClass
    Inherits ManagementObject

    Public Sub New(ByVal path As String)
        MyBase.New(path)
    End Sub

    Public Function GetInstances() As List(Of ManagementObject)
        Return Values(Nothing, ObjectName).Distinct().Select(Function(instance) New ManagementObject(instance)).ToList()
    End Function

End Class

' Stand-in for the WMI service (System.Management), which Mono does not implement.
' It answers from the text file that the environment variable WMI_DATA names, one instance a line:
' the class, then Name=Value properties, fields separated by "|". An association line has Antecedent and Dependent.

Public Class ManagementObject
    Friend ClassName As String
    Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ' An object path Class.Key='value' names the instance of that class whose property Key has that value.
    Public Sub New(ByVal path As String)
        Dim found As ManagementObject = Load().FirstOrDefault(Function(o) o.IsNamedBy(path))
        ' A path that matches nothing throws ArgumentException here, at construction; WMI binds
        ' lazily and throws ManagementException only when the object is first read.
        If found Is Nothing Then Throw New ArgumentException("Not found: " & path)
        ClassName = found.ClassName
        properties = found.properties
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            ' A missing property throws KeyNotFoundException here, not ManagementException as in
            ' WMI, and every value is a string rather than a typed WMI value.
            Return properties(propertyName)
        End Get
    End Property

    Friend Function IsOf(ByVal className As String) As Boolean
        Return String.Equals(Me.ClassName, className, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsNamedBy(ByVal path As String) As Boolean
        Dim dot As Integer = path.IndexOf("."c)
        Dim equals As Integer = path.IndexOf("="c, dot)
        Dim key As String = path.Substring(dot + 1, equals - dot - 1)
        Return IsOf(path.Substring(0, dot)) AndAlso properties.ContainsKey(key) AndAlso
            String.Equals(CStr(properties(key)), path.Substring(equals + 1).Trim("'"c, """"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ' The instances of relatedClass that an association line joins to this object, in either direction.
    Public Function GetRelated(ByVal relatedClass As String) As ManagementObjectCollection
        Dim all As List(Of ManagementObject) = Load()
        Dim related As New ManagementObjectCollection
        For Each link As ManagementObject In all
            If link.properties.ContainsKey("Antecedent") AndAlso link.properties.ContainsKey("Dependent") Then
                Dim ends As String() = {CStr(link("Antecedent")), CStr(link("Dependent"))}
                For i As Integer = 0 To 1
                    If IsNamedBy(ends(i)) Then
                        For Each other As ManagementObject In all
                            If other.IsOf(relatedClass) AndAlso other.IsNamedBy(ends(1 - i)) Then related.Add(other)
                        Next
                    End If
                Next
            End If
        Next
        Return related
    End Function

    Friend Shared Function Load() As List(Of ManagementObject)
        Dim all As New List(Of ManagementObject)
        For Each line As String In IO.File.ReadAllLines(Environment.GetEnvironmentVariable("WMI_DATA"))
            If line.Trim() = "" Then Continue For
            Dim fields As String() = line.Split("|"c)
            Dim instance As New ManagementObject With {.ClassName = fields(0).Trim()}
            For Each field As String In fields.Skip(1)
                Dim equals As Integer = field.IndexOf("="c)
                instance.properties(field.Substring(0, equals)) = field.Substring(equals + 1)
            Next
            all.Add(instance)
        Next
        Return all
    End Function

    Friend Shared Function InstancesOf(ByVal className As String) As ManagementObjectCollection
        Dim instances As New ManagementObjectCollection
        For Each instance As ManagementObject In Load().Where(Function(o) o.IsOf(className))
            instances.Add(instance)
        Next
        Return instances
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits ObjectModel.Collection(Of ManagementObject)
End Class

Public Class ManagementClass
    Private ReadOnly className As String

    Public Sub New(ByVal className As String)
        Me.className = className
    End Sub

    Public Function GetInstances() As ManagementObjectCollection
        Return ManagementObject.InstancesOf(className)
    End Function
End Class

' Takes queries of the form "Select * from Class".
Public Class ManagementObjectSearcher
    Private ReadOnly query As String

    Public Sub New(ByVal query As String)
        Me.query = query
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        ' Only the last space-separated word is read, as the class name, so a WHERE clause is not
        ' evaluated as it would be in WMI.
        Return ManagementObject.InstancesOf(query.Split(" "c).Last())
    End Function
End Class

' Stand-in for WMI's System.Management on hosts without WMI (a host and its devices), with only
' what the service calls. It answers from wmi.xml in the program's folder, a description of the
' machine: one element per instance, named by its WMI class, with its properties as attributes;
' an association's element holds the DeviceID of each end in Antecedent and Dependent.
Friend Module Wmi
    ' class and property names, as WMI's string comparisons, are case-insensitive
    Friend Function Same(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function PropertyOf(ByVal instance As XElement, ByVal propertyName As String) As String
        Return instance.Attributes().Where(Function(a) Same(a.Name.LocalName, propertyName)).Select(Function(a) a.Value).FirstOrDefault()
    End Function
End Module

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private ReadOnly queryString As String

    Public Sub New(ByVal queryString As String)
        Me.queryString = queryString
    End Sub

    Public Sub New(ByVal scope As String, ByVal queryString As String)
        Me.New(queryString)
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim machine = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wmi.xml")).Root.Elements()
        Dim associators = Regex.Match(queryString, "^\s*ASSOCIATORS\s+OF\s+\{(\w+)\.DeviceID='(.*)'\}\s+WHERE\s+AssocClass\s*=\s*(\w+)\s*$", RegexOptions.IgnoreCase)
        Dim selection = Regex.Match(queryString, "^\s*SELECT\s.+?\sFROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'((?:[^'\\]|\\.)*)')?\s*$", RegexOptions.IgnoreCase)
        Dim found As IEnumerable(Of XElement)
        If associators.Success Then
            Dim deviceID As String = associators.Groups(2).Value
            ' the other end of each association that holds the given instance
            Dim ends = From link In machine Where Same(link.Name.LocalName, associators.Groups(3).Value)
                       Let antecedent = PropertyOf(link, "Antecedent"), dependent = PropertyOf(link, "Dependent")
                       Where antecedent = deviceID OrElse dependent = deviceID
                       Select If(antecedent = deviceID, dependent, antecedent)
            found = From instance In machine
                    Where Not Same(instance.Name.LocalName, associators.Groups(1).Value) AndAlso ends.Contains(PropertyOf(instance, "DeviceID"))
        ElseIf selection.Success Then
            Dim value As String = Regex.Replace(selection.Groups(3).Value, "\\(.)", "$1")
            found = From instance In machine
                    Where Same(instance.Name.LocalName, selection.Groups(1).Value) AndAlso
                          (Not selection.Groups(2).Success OrElse Same(PropertyOf(instance, selection.Groups(2).Value), value))
        Else
            Throw New ArgumentException("Query not supported: " & queryString)
        End If
        Return New ManagementObjectCollection(found.Select(Function(instance) New ManagementObject(instance)).ToList())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private ReadOnly instances As IList

    Friend Sub New(ByVal instances As IList)
        Me.instances = instances
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return instances.GetEnumerator()
    End Function
End Class

' a DynamicObject, so that late binding (oEntry.SerialNumber) reads the property of that name
Public Class ManagementBaseObject
    Inherits DynamicObject

    Private ReadOnly instance As XElement

    Friend Sub New(ByVal instance As XElement)
        Me.instance = instance
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            Return GetPropertyValue(propertyName)
        End Get
    End Property

    Public Function GetPropertyValue(ByVal propertyName As String) As Object
        Return PropertyOf(instance, propertyName)
    End Function

    Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
        result = GetPropertyValue(binder.Name)
        Return True
    End Function
End Class

Public Class ManagementObject
    Inherits ManagementBaseObject
    Implements IDisposable

    Friend Sub New(ByVal instance As XElement)
        MyBase.New(instance)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

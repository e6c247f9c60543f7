' Stand-in for Windows Management Instrumentation (System.Management), a host that Mono lacks:
' its searcher throws NotImplementedException there. Only the members the activation code calls.
' This machine tells no hardware ids, so a query finds no objects. Compiled in off Windows only.
Namespace Global.System.Management

    Public Class ManagementBaseObject
        Public Function GetPropertyValue(propertyName As String) As Object
            Return Nothing
        End Function
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Public Function GetRelated(relatedClass As String) As ManagementObjectCollection
            Return New ManagementObjectCollection()
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ManagementObject() {}.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObjectSearcher
        Public Sub New(queryString As String)
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementObjectCollection()
        End Function
    End Class

End Namespace

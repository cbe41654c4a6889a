' Maps a type's public, writable instance properties to column names and uses that mapping to read
' column lists and fill objects from string dictionaries. A property's column name is the Name of
' its Column attribute when that name is not blank, and otherwise the property name. GetFieldsName
' returns the names in the order reflection gives them. SetValues looks up each dictionary key and
' converts the string to the property's type. Both keep per-type results in concurrent
' dictionaries, so later calls for the same type reuse them.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Collections.Concurrent
Imports System.Reflection

Namespace Database
Public Module ReflectionExtensions

    ''' <summary>
    ''' Each call for a given type returns this same cached list, so a caller's changes to it are
    ''' seen by every later call.
    ''' </summary>
    Private ReadOnly ColumnNamesCache As New ConcurrentDictionary(Of Type, List(Of String))()
    Private ReadOnly ColumnPropertyMapCache As New ConcurrentDictionary(Of Type, Dictionary(Of String, Reflection.PropertyInfo))()

    Public Function GetFieldsName(type As Type) As List(Of String)
        ' A null type gets a new empty list, which is not cached.
        If type Is Nothing Then Return New List(Of String)()
        Return ColumnNamesCache.GetOrAdd(type, Function(t) ComputeColumnNames(t))
    End Function

    Private Function ComputeColumnNames(type As Type) As List(Of String)
        Dim props = type.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
        Return props.Where(Function(p) p.CanWrite).Select(Function(p) GetColumnName(p)).ToList()
    End Function

    Public Sub SetValues(Of T)(obj As T, dic As Dictionary(Of String, String))
        If obj Is Nothing OrElse dic Is Nothing Then Return

        Dim objType = GetType(T)
        ' The key is the compile-time T, not obj.GetType(), so when T is a base type, properties
        ' that only the runtime subclass declares are never set.
        Dim properties = ColumnPropertyMapCache.GetOrAdd(objType,
                                                         Function(declaringType)
                                                             Dim props = declaringType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                                                             ' Keys are case-insensitive, so two properties whose
                                                             ' column names differ only by case, such as "Id" and
                                                             ' "ID", make ToDictionary throw the first time this
                                                             ' type is used.
                                                             Return props.Where(Function(p) p.CanWrite).ToDictionary(Function(p) GetColumnName(p), Function(p) p, StringComparer.OrdinalIgnoreCase)
                                                         End Function)

        For Each kvp In dic
            Dim prop As Reflection.PropertyInfo = Nothing
            ' Keys that match no property are skipped without error.
            If properties.TryGetValue(kvp.Key, prop) Then
                prop.SetValue(obj, ConvertStringToType(kvp.Value, prop.PropertyType))
            End If
        Next
    End Sub

    Private Function GetColumnName(prop As Reflection.PropertyInfo) As String
        Dim attribute = prop.GetCustomAttribute(Of ColumnAttribute)()
        If attribute IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attribute.Name) Then
            Return attribute.Name
        Else
            Return prop.Name
        End If
    End Function

    Private Function ConvertStringToType(value As String, targetType As Type) As Object
        If targetType Is GetType(String) Then
            Return value
        End If

        ' For a Nullable target, a null or empty string becomes Nothing; otherwise "42" for
        ' Integer? is converted as Integer, giving 42.
        Dim underlying As Type = Nullable.GetUnderlyingType(targetType)
        If underlying IsNot Nothing Then
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            Else
                targetType = underlying
            End If
        End If
        If targetType.IsEnum Then Return [Enum].Parse(targetType, value)
        ' A non-nullable target given an empty string throws here, and number and date parsing
        ' follow the current culture.
        Return Convert.ChangeType(value, targetType)
    End Function

End Module
End Namespace

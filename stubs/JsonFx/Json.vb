' Stand-in for JsonFx (JsonFx.Json.JsonReader, JsonWriter), written for draraVel to run here.
' Hands on to the framework's JavaScriptSerializer (System.Web.Extensions). Read gives JSON objects
' as ExpandoObject (so members can be read late-bound, obj.name), arrays as Object() and numbers,
' strings, booleans and null as themselves; Write turns objects (public fields and properties,
' dictionaries, ExpandoObject, lists) into JSON text.
Imports System.Collections
Imports System.Dynamic
Imports System.Web.Script.Serialization

Namespace JsonFx.Json

    Public Class JsonReader
        Public Function Read(input As String) As Object
            If String.IsNullOrEmpty(input) Then Return Nothing   ' no JSON text (e.g. a plain file upload) reads as null
            Dim ser As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
            Return ToDynamic(ser.DeserializeObject(input))
        End Function

        Private Shared Function ToDynamic(value As Object) As Object
            If TypeOf value Is IDictionary(Of String, Object) Then
                Dim obj As IDictionary(Of String, Object) = New ExpandoObject()
                For Each kv In DirectCast(value, IDictionary(Of String, Object))
                    obj(kv.Key) = ToDynamic(kv.Value)
                Next
                Return obj
            End If
            If TypeOf value Is IList Then
                Dim items As New List(Of Object)
                For Each item As Object In DirectCast(value, IList)
                    items.Add(ToDynamic(item))
                Next
                Return items.ToArray()
            End If
            Return value
        End Function
    End Class

    Public Class JsonWriter
        Public Function Write(value As Object) As String
            Dim ser As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}
            ser.RegisterConverters({New ExpandoConverter()})
            Return ser.Serialize(value)
        End Function

        ''' <summary>Writes an ExpandoObject as the JSON object of its members.</summary>
        Private Class ExpandoConverter
            Inherits JavaScriptConverter

            Public Overrides ReadOnly Property SupportedTypes As IEnumerable(Of Type)
                Get
                    Return {GetType(ExpandoObject)}
                End Get
            End Property

            Public Overrides Function Serialize(obj As Object, serializer As JavaScriptSerializer) As IDictionary(Of String, Object)
                Return New Dictionary(Of String, Object)(DirectCast(obj, IDictionary(Of String, Object)))
            End Function

            Public Overrides Function Deserialize(dictionary As IDictionary(Of String, Object), type As Type, serializer As JavaScriptSerializer) As Object
                Throw New NotSupportedException()
            End Function
        End Class
    End Class

End Namespace

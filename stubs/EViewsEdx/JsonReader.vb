' Stand-in for the JSON tokenizer of EViews' interop library. It hands the tokenizing on to
' Newtonsoft.Json's JsonTextReader and reports each token as a JsonTokenType.
Imports System.IO
Imports Newtonsoft.Json

Namespace EViewsEdx

    Public Enum JsonTokenType
        JSON_ERROR
        JSON_EOF
        JSON_ARRAY_BEGIN
        JSON_ARRAY_END
        JSON_OBJECT_BEGIN
        JSON_OBJECT_END
        JSON_FIELDNAME
        JSON_STRING
        JSON_NUMBER
        JSON_BOOLEAN
        JSON_NULL
    End Enum

    Public Class JsonReader
        Private reader As JsonTextReader = Nothing
        Private position As Long = 0
        Private peeked As Boolean = False
        Private peekedType As JsonTokenType
        Private peekedVal As Object = Nothing

        Public Sub AttachToData(data() As Byte)
            Detach()
            If data Is Nothing Then data = New Byte() {}
            reader = New JsonTextReader(New StreamReader(New MemoryStream(data)))
            ' Dates and decimals stay as the reply wrote them: strings stay strings.
            reader.DateParseHandling = DateParseHandling.None
            position = 0
        End Sub

        Public Sub Detach()
            If reader IsNot Nothing Then reader.Close()
            reader = Nothing
            peeked = False
        End Sub

        ''' <summary>
        ''' Counts the tokens taken from the reply, so it grows through the reply.
        ''' </summary>
        Public Function GetPosition() As Long
            Return position
        End Function

        Public Function ReadToken(ByRef val As Object) As JsonTokenType
            If peeked Then
                peeked = False
                val = peekedVal
                Return peekedType
            End If
            Return NextToken(val)
        End Function

        Public Function PeekToken(ByRef val As Object) As JsonTokenType
            If Not peeked Then
                peekedType = NextToken(peekedVal)
                peeked = True
            End If
            val = peekedVal
            Return peekedType
        End Function

        ''' <summary>
        ''' Skips the next value whole, with everything nested in it.
        ''' </summary>
        Public Sub SkipValue()
            Dim val As Object = Nothing
            Dim depth As Integer = 0
            Do
                Select Case ReadToken(val)
                    Case JsonTokenType.JSON_ARRAY_BEGIN, JsonTokenType.JSON_OBJECT_BEGIN
                        depth += 1
                    Case JsonTokenType.JSON_ARRAY_END, JsonTokenType.JSON_OBJECT_END
                        depth -= 1
                    Case JsonTokenType.JSON_EOF, JsonTokenType.JSON_ERROR
                        Exit Do
                End Select
            Loop While depth > 0
        End Sub

        Private Function NextToken(ByRef val As Object) As JsonTokenType
            val = Nothing
            If reader Is Nothing Then Return JsonTokenType.JSON_EOF
            Try
                If Not reader.Read() Then Return JsonTokenType.JSON_EOF
            Catch ex As JsonReaderException
                Return JsonTokenType.JSON_ERROR
            End Try
            position += 1
            val = reader.Value
            Select Case reader.TokenType
                Case JsonToken.StartArray
                    Return JsonTokenType.JSON_ARRAY_BEGIN
                Case JsonToken.EndArray
                    Return JsonTokenType.JSON_ARRAY_END
                Case JsonToken.StartObject
                    Return JsonTokenType.JSON_OBJECT_BEGIN
                Case JsonToken.EndObject
                    Return JsonTokenType.JSON_OBJECT_END
                Case JsonToken.PropertyName
                    Return JsonTokenType.JSON_FIELDNAME
                Case JsonToken.String
                    Return JsonTokenType.JSON_STRING
                Case JsonToken.Integer, JsonToken.Float
                    Return JsonTokenType.JSON_NUMBER
                Case JsonToken.Boolean
                    Return JsonTokenType.JSON_BOOLEAN
                Case JsonToken.Null
                    Return JsonTokenType.JSON_NULL
            End Select
            Return JsonTokenType.JSON_ERROR
        End Function
    End Class

End Namespace

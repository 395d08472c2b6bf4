' Converts between objects and JSON text with DataContractJsonSerializer, going through UTF-8
' bytes in a MemoryStream because the serializer works on streams rather than strings. Each reader
' builds a serializer for the requested type, and the second reader also applies a custom date
' format.
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json
Imports System.Runtime.Serialization

Public NotInheritable Class JsonHelper

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' JSONデータをデシリアライズする
    ''' </summary>
    ''' <typeparam name="T">オブジェクトの型</typeparam>
    ''' <param name="jsonString">JSON文字列</param>
    ''' <returns>オブジェクト</returns>
    Public Shared Function JsonDeserialize(Of T)(ByVal jsonString As String) As T
        ' DataContractJsonSerializerオブジェクトを作成
        ' デシリアライズするオブジェクトの型を指定する
        Dim serializer As _
            New DataContractJsonSerializer(GetType(T))

        ' DirectCast throws InvalidCastException when the read object is not a T, unlike the
        ' TryCast in the overload below.
        Using memoryStream As New MemoryStream(Encoding.UTF8.GetBytes(jsonString))
            ' JSONデータをデシリアライズ
            ' memoryStreamからデシリアライズするため、文字コードに注意する
            ' 必要があればencodingを指定する
            Return DirectCast(serializer.ReadObject(memoryStream), T)
        End Using
    End Function

    ''' <summary>
    ''' JSONデータをデシリアライズする
    ''' </summary>
    ''' <typeparam name="T">オブジェクトの型</typeparam>
    ''' <param name="jsonString">JSON文字列</param>
    ''' <param name="DateTimeFormatString">日付のフォーマット</param>
    ''' <returns>オブジェクト</returns>
    Public Shared Function JsonDeserialize(Of T As {New, Class})(ByVal jsonString As String, ByVal DateTimeFormatString As String) As T

        ' DateTimeFormat makes dates follow the given pattern instead of the serializer's default
        ' /Date(...)/ form.
        Dim settings As New DataContractJsonSerializerSettings

        '日付のフォーマット指定する
        settings.DateTimeFormat = New DateTimeFormat(DateTimeFormatString)

        'T型のオブジェクトを作成
        Dim result As New T

        ' デシリアライズ

        Dim memoryStream = New MemoryStream(Encoding.UTF8.GetBytes(jsonString))

        ' result is created as a fresh T only so that its runtime type picks the data contract; it
        ' is then replaced by the object that was read.
        Dim serializer = New DataContractJsonSerializer(result.GetType, settings)

        ' TryCast yields Nothing rather than throwing when the read object is not a T.
        result = TryCast(serializer.ReadObject(memoryStream), T)

        ' The stream is closed by hand because it is not in a Using block.
        memoryStream.Close()

        Return result

    End Function

    ''' <summary>
    ''' オブジェクトデータをシリアライズする
    ''' </summary>
    ''' <param name="data">オブジェクト</param>
    ''' <returns>JSON文字列</returns>
    Public Shared Function JsonSerialize(ByVal data As Object) As String
        ' オブジェクトRecordをDataContractJsonSerializerオブジェクト
        ' つまりシリアライズするオブジェクトと同じ型を指定して、
        ' インスタンスを作成する
        ' 必要があればシリアライズの設定をコンストラクタで適用する

        Dim serializer As _
            New DataContractJsonSerializer(data.GetType)
        ' data must not be Nothing, since data.GetType picks the contract. The written bytes are
        ' UTF-8, matching the decode at the end.
        Dim json As Byte()

        Using memoryStream As New MemoryStream
            ' シリアライズして、memorySteramに吐き出す

            serializer.WriteObject(memoryStream, data)

            ' メモリストリームの内容をバイト列に変換する
            json = memoryStream.ToArray
        End Using

        ' バイト列を文字列に変換する
        Return Encoding.UTF8.GetString(json, 0, json.Length)
    End Function

End Class

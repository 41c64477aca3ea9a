Namespace Global.ZalvaRen.Cimera.Common

    ''' <summary>
    ''' A cache object in its string form: one XML element named by the object's class, with the
    ''' object's values as attributes.
    ''' </summary>
    Public Class SerializedObject

        Private mzElement As XElement

        Public Sub New(ByVal rstrSerializedObject As String)
            mzElement = XElement.Parse(rstrSerializedObject)
        End Sub

        Public Sub New(ByVal rzElement As XElement)
            mzElement = rzElement
        End Sub

        Public ReadOnly Property ClassName As String
            Get
                Return mzElement.Name.LocalName
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal rstrName As String) As String
            Get
                Return mzElement.Attribute(rstrName).Value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mzElement.ToString(SaveOptions.DisableFormatting)
        End Function

    End Class

    ''' <summary>
    ''' An object that the server hands to every client's cache: its ID and its name.
    ''' </summary>
    Public MustInherit Class CacheObject

        Public ReadOnly Property ObjectID As String
        Public ReadOnly Property Name As String

        Protected Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            ObjectID = rstrObjectID
            Name = rstrName
        End Sub

        Protected Sub New(ByVal rzSerializedObject As SerializedObject)
            Me.New(rzSerializedObject("ObjectID"), rzSerializedObject("Name"))
        End Sub

        Public Function SerializeObject() As SerializedObject
            Return New SerializedObject(New XElement(Me.GetType().Name, New XAttribute("ObjectID", ObjectID), New XAttribute("Name", Name)))
        End Function

    End Class

    ''' <summary>
    ''' The objects of one answer from the server.
    ''' </summary>
    Public Class CacheObjects
        Public ReadOnly Property List As New List(Of CacheObject)
    End Class

    Public Class CacheObjectCollection
        Inherits CacheObjects

        Public Function Count() As Integer
            Return List.Count
        End Function

        ''' <summary>
        ''' The index counts from 1.
        ''' </summary>
        Public Function GetCacheObject(ByVal rintIndex As Integer) As CacheObject
            Return List(rintIndex - 1)
        End Function

    End Class

End Namespace

Namespace Global.ZalvaRen.Cimera.Common

    ''' <summary>
    ''' A Bucket holds only what CacheObject holds. SerializeObject uses the class name as the
    ''' element name, and CachedTypes groups objects by it, so renaming the class changes both the
    ''' stored form and the grouping.
    ''' </summary>
    Public Class Bucket
        Inherits CacheObject

        ''' <summary>
        ''' Builds the object as the server hands it out, from its ID and its name.
        ''' </summary>
        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        ''' <summary>
        ''' Rebuilds the object from its stored element, reading the ObjectID and Name attributes.
        ''' If either attribute is missing, XElement.Attribute returns Nothing and the indexer
        ''' throws.
        ''' </summary>
        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' An item type, with the same two constructors as Bucket. Its element name is ItemType.
    ''' </summary>
    Public Class ItemType
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A link, with the same two constructors. Its element name is Link.
    ''' </summary>
    Public Class Link
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A valid link, with the same two constructors. Its element name is ValidLink.
    ''' </summary>
    Public Class ValidLink
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A life cycle, with the same two constructors. Its element name is LifeCycle.
    ''' </summary>
    Public Class LifeCycle
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A status, with the same two constructors. Its element name is Status.
    ''' </summary>
    Public Class Status
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A user, with the same two constructors. Its element name is User.
    ''' </summary>
    Public Class User
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A group, with the same two constructors. Its element name is Group.
    ''' </summary>
    Public Class Group
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

    ''' <summary>
    ''' A role, with the same two constructors. Its element name is Role.
    ''' </summary>
    Public Class Role
        Inherits CacheObject

        Public Sub New(ByVal rstrObjectID As String, ByVal rstrName As String)
            MyBase.New(rstrObjectID, rstrName)
        End Sub

        Public Sub New(ByVal rzSerializedObject As SerializedObject)
            MyBase.New(rzSerializedObject)
        End Sub

    End Class

End Namespace

''' <summary>
''' Keeps the script's own objects out of sight and out of play while they are not used, and
''' brings them back when they are.
''' </summary>
Public Class ObjectsHandler

    Public Sub hideObject(obj As GTA.Object)
        obj.Visible = False
        obj.Collision = False
    End Sub

    Public Sub releaseObject(obj As GTA.Object, bVisible As Boolean, bCollision As Boolean)
        obj.Visible = bVisible
        obj.Collision = bCollision
    End Sub

End Class

' Plain data holder for the outcome of a tag layout run, with success and rollback flags, several
' tag counts and a message.
Option Strict On
Option Explicit On

Public Class RoboContourHoleTagLayoutResult
    Public Property Success As Boolean
    Public Property TotalTags As Integer
    Public Property PlacedTags As Integer
    Public Property CleanTags As Integer
    Public Property FallbackTags As Integer
    Public Property FailedTags As Integer
    Public Property RolledBack As Boolean
    Public Property FinalCollisionCount As Integer
    ''' <summary>
    ''' Starts as an empty string instead of Nothing, unlike the properties above, which start at
    ''' False or zero.
    ''' </summary>
    Public Property Message As String = ""
End Class

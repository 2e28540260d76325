''' <summary>
''' English format strings for the tag counts on the tag-initializing page.
''' </summary>
Public Class StringsEn
    Public Const WriteEPCProcessingTags As String = "{0} of {1} tags written, {2} remaining"
    Public Const TagSelectionChange As String = "{0} of {1} tags written"
    Public Const ActionTagCount As String = "{0} tags written"
End Class

''' <summary>
''' One line of RFAutomationTaskList.txt, with its columns in file order.
''' </summary>
Public Class RFAutomationTask
    Public ModelName As String
    Public CentralPath As String
    Public RevitVersion As String
    Public ProjectGUID As String
    Public ModelGUID As String
    Public Tool As String
    Public RFFunction As String
    Public FunctionParameters As String
    Public CSFilePath As String
    Public Creator As String
    Public OpenDetached As Boolean
    Public BIM360CloudRegion As String
    Public SyncBeforeClose As Boolean
    Public LeaveOpen As Boolean
End Class

''' <summary>
''' A model that the task list names, opened once for all its tasks. WorksetStatus is "All",
''' "None" or "LastViewed".
''' </summary>
Public Class RFAutomationModel
    Public ModelName As String
    Public CentralPath As String
    Public RevitVersion As String
    Public ProjectGUID As String
    Public ModelGUID As String
    Public OpenDetached As Boolean
    Public BIM360CloudRegion As String
    Public SyncBeforeClose As Boolean
    Public LeaveOpen As Boolean
    Public WorksetStatus As String
End Class

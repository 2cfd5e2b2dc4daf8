''' <summary>
''' Values shared by every module: the company connection's provider and string, the year suffix of
''' the year tables and the current branch.
''' </summary>
Module FIMRDLL
    Public dsnCompType As String
    Public dsnCompStr As String
    Public sYearTag As String = ""
    Public sBranCode As String
End Module

' Each function passes a fixed, sorted select with dsnCompType and dsnCompStr to getdata; none
' takes parameters, so every call reads the whole table.
Imports MODPOCNTUPDT.DBFunctions

Module ICModule
    Function GetProjects() As DataTable
        Dim S As String
        S = "select * from glprojects order by projdesc"
        Return getdata(dsnCompType, dsnCompStr, S)
    End Function

    Function GetItemCode() As DataTable
        Dim S As String
        S = "select * from icitems order by itemdesc"
        Return getdata(dsnCompType, dsnCompStr, S)
    End Function

    ''' <summary>
    ''' Only the itemgroup column comes back, unlike the select-all queries, so callers get no other
    ''' field here; GetItemType does the same for itemType.
    ''' </summary>
    Function GetItemGroup() As DataTable
        Dim S As String
        S = "select itemgroup from icitemgroup order by itemgroup"
        Return getdata(dsnCompType, dsnCompStr, S)
    End Function

    Function GetItemType() As DataTable
        Dim S As String
        S = "select itemType from icitemType order by itemtype"
        Return getdata(dsnCompType, dsnCompStr, S)
    End Function
    Function GetCtrlItems() As DataTable
        Dim S As String
        S = "select * from icitemctrl order by ctrldesc"
        Return getdata(dsnCompType, dsnCompStr, S)
    End Function
End Module

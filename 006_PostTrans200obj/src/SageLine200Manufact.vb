''' <summary>
''' Groups one helper object per manufacturing record type, such as BOMs, drawings, operations,
''' operation resources, tools, machines, labour, cost headings and reasons, plus a defaults holder,
''' so callers reach them all through one instance. Each reset method calls every helper in turn.
''' ResetCacheSoft also clears the defaults read flag, while ResetAllCache leaves defaults alone and
''' calls each helper's full reset.
''' </summary>
Public Class SageLine200Manufact
    Public bom As New SageLine200bom
    Public drawings As New SageLine200drawings
    Public operations As New SageLine200operations
    Public operationsResource As New SageLine200operationsResource
    Public toolsGroup As New SageLine200ToolsGroup
    Public machinesGroup As New SageLine200MachineGroup
    Public labourGroup As New SageLine200LabourGroup
    Public costHeading As New SageLine200costHeading
    Public tools As New SageLine200Tool
    Public machines As New SageLine200Machine
    Public labour As New SageLine200Labour
    Public reasons As New SageLine200reasons
    ''' <summary>
    ''' Tracks only whether defaults have been read: read sets the flag and ResetCacheSoft clears
    ''' it, so the next read starts again.
    ''' </summary>
    Public Class SageLine200ManufactDef
        Public Sub read()
            hasBeenRead = True
        End Sub
        Private hasBeenRead As Boolean = False
        Public Sub ResetCacheSoft()
            hasBeenRead = False
        End Sub
    End Class
    Public defaults As New SageLine200ManufactDef
    Public Sub ResetAllCache()
        bom.ResetAllCache()
        operations.ResetAllCache()
        operationsResource.ResetAllCache()
        drawings.ResetAllCache()
        toolsGroup.ResetAllCache()
        machinesGroup.ResetAllCache()
        labourGroup.ResetAllCache()
        costHeading.ResetAllCache()
        tools.ResetAllCache()
        machines.ResetAllCache()
        labour.ResetAllCache()
        reasons.ResetAllCache()

    End Sub
    Public Sub ResetCacheSoft()
        defaults.ResetCacheSoft()
        bom.ResetCacheSoft()
        operations.ResetCacheSoft()
        operationsResource.ResetCacheSoft()
        drawings.ResetCacheSoft()
        toolsGroup.ResetCacheSoft()
        machinesGroup.ResetCacheSoft()
        labourGroup.ResetCacheSoft()
        costHeading.ResetCacheSoft()
        tools.ResetCacheSoft()
        machines.ResetCacheSoft()
        labour.ResetCacheSoft()
        reasons.ResetCacheSoft()

    End Sub
End Class

Namespace Database.Base
''' <summary>
''' Operation that fires a trigger; TriggerType sets before or after it.
''' </summary>
Public Enum TriggerEvent
    ''' <summary>
    ''' 删除触发
    ''' </summary>
    Delete
    ''' <summary>
    ''' 修改触发
    ''' </summary>
    Update
    ''' <summary>
    ''' 插入触发
    ''' </summary>
    Insert
End Enum

Public Enum TriggerType
    ''' <summary>
    ''' 操作后触发
    ''' </summary>
    After
    ''' <summary>
    ''' 操作前触发
    ''' </summary>
    Before
End Enum
End Namespace

#Region "Task Scheduler Managed Wrapper"
Imports System

''' <summary>
''' Enumerates the trigger types - copied from the TaskScheduler API
''' </summary>
Public Enum TaskTriggerType
    ''' <summary>
    ''' Members after Once take the next integers in declared order, so inserting or moving one
    ''' shifts every later value. EventAtLogon is 7.
    ''' </summary>
    Once                = 0
    Daily
    Weekly
    MonthlyDate
    MonthlyDOW
    EventOnIdle
    EventAtSystemStart
    EventAtLogon    
End Enum
#End Region

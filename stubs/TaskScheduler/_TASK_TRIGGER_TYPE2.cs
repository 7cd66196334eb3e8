// Stand-in for the interop assembly of the Windows Task Scheduler 2.0 type library (taskschd.dll): the trigger type
// enumeration with the value the suite uses (the logon trigger) and its value in that library.
namespace TaskScheduler
{
    public enum _TASK_TRIGGER_TYPE2
    {
        TASK_TRIGGER_LOGON = 9
    }
}

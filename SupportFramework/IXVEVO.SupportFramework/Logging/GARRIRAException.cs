using System;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// Records a handled exception: the constructor writes it to the debug log. It is not thrown.
    /// </summary>
    public class GARRIRAException : Exception
    {
        public enum SeverityLevel { Critical, Medium, MINOR, INFO, INFORMATION }

        public enum ExceptionType { EXCEPTION, General, HANDLED }

        public GARRIRAException(SeverityLevel severity, ExceptionType type, Exception exception)
            : base(exception.Message, exception)
        {
            new DebugLogger().LogMessage(severity + " " + type + ": " + exception);
        }
    }
}

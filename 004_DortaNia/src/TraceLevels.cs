namespace DortaNia
{
    // Log levels that the modules pass to CUtilities.log (an int level; lower is more important).
    public static class ETraceLevel
    {
        public const int eTrace_User = 1;
        public const int eTrace_Info = 10;
    }

    public static class INFORMATIONLEVEL
    {
        public const int ERROR = 1;
        public const int INFO = 10;
        public const int DEBUG = 80;
    }

    public static class TraceLevel
    {
        public const int Detail = 80;
    }
}

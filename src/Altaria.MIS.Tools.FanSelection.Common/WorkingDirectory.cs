namespace Altaria.MIS.Tools.FanSelection.Common
{
    public static class WorkingDirectory
    {
        static WorkingDirectory()
        {
            // Runs before first access, so Directory starts as the install folder.
            SetDefault();
        }

        // reset to default working directory
        public static void SetDefault()
        {
            Directory = System.AppContext.BaseDirectory;
        }

        // set to given path
        public static void Set(string directory)
        {
            // Stored as given, with no existence check or null check.
            Directory = directory;
        }

        // append to current working directory
        public static void Move(string directory)
        {
            // Path.Combine discards the current directory when the argument is rooted, and throws
            // on null, so Move can jump elsewhere.
            Directory = System.IO.Path.Combine(Directory, directory);
        }

        // current working directory
        public static string Directory { get; private set; }
    }
}

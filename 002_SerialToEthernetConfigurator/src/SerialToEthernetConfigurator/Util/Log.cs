using System;
using System.IO;

namespace SerialToEthernetConfigurator.Util
{
    /// <summary>
    /// File logger with a fixed pool of files log_1.txt to log_N.txt that rotates by size;
    /// Configure must run first or LogPath is null.
    /// </summary>
    public static class Log
    {
        /** This enum represents all the possible verbosity levels. */
        public enum Verbosity
        {
            DISPLAY = 5,
            ERROR = 10,
            INFO = 15,
            DEBUG = 20
        };

        /** This struct contains the necessary configuration for the logger */
        public struct Config
        {
            public string LogPath;
            public Verbosity VerbosityLevel;
            public int PoolSize;
            public int MaxSize;
        };


        private static String LogPath = null;
        public static Verbosity VerbosityLevel = Verbosity.INFO;
        private static int poolSize = 3;
        private static int maxSize = 1000000;


        /**
         * Used to configure the Log object
         * @param config configuration
         */
        public static void Configure(Config config)
        {
            Log.LogPath = config.LogPath;
            // CreateDirectory also builds any missing parent folders.
            if (!Directory.Exists(LogPath))
            {
                Directory.CreateDirectory(LogPath);
            }
            Log.VerbosityLevel = config.VerbosityLevel;
            Log.poolSize = config.PoolSize;
            Log.maxSize = config.MaxSize;
        }


        /**
         * Used to add a new entry to the log file.
         * @param level verbosity level at which the info specified in the format argument should be written
         * @param format string indicating the format in which the args will be printed
         * @param args variable arguments representing the data which will be printed to the log file
         */
        private static Object lockObj = new Object();
        public static void WriteLine(Verbosity level, String format, params Object[] args)
        {
            // Higher enum values are more verbose, so at INFO both DEBUG and higher values are
            // dropped.
            if (level > VerbosityLevel) return;

            // The lock only serializes writers within this process; other processes writing the
            // same files are not coordinated.
            lock (lockObj)
            {
                DateTime latestDate = new DateTime(1900, 1, 1);
                int latestFileNum = -1;

                // look for the most recent log file to work with
                for (int i = 0; i < poolSize; ++i)
                {
                    String FilePath = LogPath + "\\log_" + (i + 1) + ".txt";
                    if (File.Exists(FilePath))
                    {
                        DateTime lastWriteTime = File.GetLastWriteTime(FilePath);
                        if (DateTime.Compare(lastWriteTime, latestDate) > 0)
                        {
                            latestFileNum = i;
                            latestDate = lastWriteTime;
                        }
                    }
                }

                if (latestFileNum == -1)
                {
                    // no log exists. Use the first one
                    latestFileNum = 0;
                }

                String filePath = LogPath + "\\log_" + (latestFileNum + 1) + ".txt";
                if (File.Exists(filePath))
                {
                    FileInfo oFile = new FileInfo(filePath);
                    // Once the current file passes maxSize, the next slot is wiped and used,
                    // wrapping from log_N back to log_1. Example with a pool of 3: log_3 full, so
                    // log_1 is deleted and reused.
                    if (oFile.Length > maxSize)
                    {
                        latestFileNum++;
                        if (latestFileNum == poolSize)
                        {
                            latestFileNum = 0;
                        }
                        filePath = LogPath + "\\log_" + (latestFileNum + 1) + ".txt";
                        File.Delete(filePath);
                    }
                }

                using (StreamWriter writer = File.AppendText(filePath))
                {
                    // format goes through String.Format, so a message containing literal braces throws
                    // FormatException; the writer is closed all the same.
                    writer.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffff") + "  " + level.ToString() + "\t" + String.Format(format, args));
                }
            }
        }
    }
}

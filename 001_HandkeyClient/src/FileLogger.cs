/*
 * Writes timestamped log lines to a text file in the user's application-data folder and starts a
 * new file once the calendar day changes. Each log call first runs checkLogFile, which asks
 * currentFileIsValid and, when that is false, closes the current writer and opens a new one
 * through newFile. generateFileName records the creation time that the validity check later
 * compares. Every entry is flushed as soon as it is written.
 */
using System;
using System.Net.Sockets;
using System.IO;

namespace HandkeyClient
{
    public class FileLogger : ILogger
    {
        /// <summary>
        /// Set only by generateFileName; its date part decides when the file is rotated.
        /// </summary>
        private DateTime mDateCreation;
        private StreamWriter mCurrentFile;

        public void log(string pText, bool pReturn = true)
        {
            checkLogFile();
            if (mCurrentFile != null)
            {
                String _prefix = DateTime.Now.ToString("HH-mm-ss.fff - ");
                if (pReturn)
                {
                    mCurrentFile.WriteLine(_prefix + pText);
                }
                else
                {
                    mCurrentFile.Write(_prefix + pText);
                }
                // Flushing after each entry hands it to the file even if close is never called.
                mCurrentFile.Flush();
            }
        }

        public void close()
        {
            if (mCurrentFile != null)
            {
                mCurrentFile.Close();
                // Clearing the field makes the next log call open a new file rather than write to
                // the closed writer.
                mCurrentFile = null;
            }
        }

        public StreamWriter newFile()
        {
            String _filename = generateFileName();
            Console.Write(String.Format("Creation d'un fichier de log {0}\n", _filename));
            return File.CreateText(_filename);
        }

        public String generateFileName()
        {
            // This side effect must happen whenever a file is opened, because currentFileIsValid
            // compares against it.
            mDateCreation = DateTime.Now;
            return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), String.Format("HandKeyLogs - {0}.txt", mDateCreation.ToString("yyyy-MM-dd HH-mm-ss")));
        }

        public bool currentFileIsValid()
        {
            bool _fileValid = true;
            if (mCurrentFile == null)
            {
                _fileValid = false;
            }
            else
            {
                // Compares calendar dates only: a file created at 23:59 fails this check on the
                // first log after midnight.
                if (mDateCreation.Date < DateTime.Now.Date)
                {
                    _fileValid = false;
                }
            }

            return _fileValid;
        }

        public void checkLogFile()
        {
            if (!currentFileIsValid())
            {
                // The old writer is closed before it is replaced here.
                close();
                mCurrentFile = newFile();
            }
        }
    }
}

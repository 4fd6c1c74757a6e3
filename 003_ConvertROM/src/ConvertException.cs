using System;

namespace ConvertROM
{
    /// <summary>
    /// Carries a process exit code with a message so the catch in Main.Run can report both through
    /// _DisplayUsage.
    /// </summary>
    public class ConvertException : Exception
    {
        // Private member variables
        private int _exitCode;
        private string _message;

        // Constructor
        public ConvertException(int exitCode, String msg)
        {
            _exitCode = exitCode;
            _message = msg;
        }

        // Getter for exitCode value
        public int ExitCode
        {
            get { return _exitCode; }
        }

        // Overwrite self's message method
        public override string Message
        {
            // Returns the text given to the constructor, not the base Exception message.
            get { return _message; }
        }

        // Return self's string representation
        public override string ToString()
        {
            return _message;
        }
    }
}

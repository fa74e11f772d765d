/*
 * Holds the status fields that entity classes such as Category inherit: an error message, a stack
 * trace and an existence flag. The strings start empty rather than null, and Exists starts false.
 */
namespace NorreLio.Integration
{
    internal class Base
    {
        private string errorMessage = string.Empty;
        public string ErrorMessage
        {
            get { return errorMessage; }
            set { errorMessage = value; }
        }
        private string stackTrace = string.Empty;
        public string StackTrace
        {
            get { return stackTrace; }
            set { stackTrace = value; }
        }
        private bool exists;
        public bool Exists
        {
            get { return exists; }
            set { exists = value; }
        }
    }
}

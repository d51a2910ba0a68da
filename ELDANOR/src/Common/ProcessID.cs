using System;
using System.Xml.Serialization;



namespace ELDANOR.Common
{
    public class ProcessInstance
    {
        /// <summary>
        /// ID stays 0 until the instance has been assigned in the database.
        /// </summary>
        public int ID;                      // The ID of the process instance (updated when assigned to the database)
        public int PID;                     // The identifier for the process

        public ELDANORPrograms ELDANORProgram;      // The ELDANOR program who is processed 
    }

    [XmlRoot("Error", IsNullable = true)]
    public class AppCodeError
    {
        public int ErrorNumber = 0;
        public String ErrorText = "";

        /// <summary>
        /// The private constructor keeps callers on the public one, which needs an error number.
        /// </summary>
        private AppCodeError()
        {
        }

        /// <summary>
        /// The default applies only when the argument is omitted. Passing null explicitly stores
        /// null in ErrorText.
        /// </summary>
        public AppCodeError(int _ErrorNumber, string _ErrorText = "")
        {
            ErrorNumber = _ErrorNumber;
            ErrorText = _ErrorText;
        }
    }
}

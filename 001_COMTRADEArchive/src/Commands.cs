namespace COMTRADEArchive
{
    /// <summary>
    /// Plain data holder for one rule line of DME_Commands.INI, read by MoveWWClass.cs.
    /// </summary>
    class Commands
    {
        public string fileType;
        public string columnName;
        public string command;
        public string number;
    }
}

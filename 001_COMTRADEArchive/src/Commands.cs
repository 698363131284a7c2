namespace COMTRADEArchive
{
    /// <summary>
    /// Plain data holder; no code shown reads or writes it.
    /// </summary>
    class Commands
    {
        public string fileType;
        public string columnName;
        public string command;
        public string number;
    }
}

namespace ELDANOR.Metadata
{
    /// <summary>
    /// Strings start empty, not null, and JoinValues starts true. The default Separator is the ¤
    /// sign, so a value that itself contains ¤ can't be told apart once values are joined with it.
    /// </summary>
    public class MetadataOptions
    {
        public MetadataPrograms MetadataProgram = MetadataPrograms.None;
        public string Username = "";
        public bool JoinValues = true;
        public string Separator = "¤";
        public string SQLSentence = "";
        public int SettingsID = 0;
    }


    /// <summary>
    /// All string fields start empty rather than null; Required and FoundInTable start false.
    /// </summary>
    public class Metadata
    {
        public string Value = "";                   // Den indtastede metadata.
        public bool Required = false;               // Der skal være indtastet metadata.
        public bool FoundInTable = false;           // Metadata templaten blev fundet.
        public int TemplateNumber = 0;
        public string ObjectName = "";              // Kun til Print Job Control. Navnet på det gemte objekt.
        public string Template = "";                // Kun til Print Job Control. Den template som er blevet brugt.
        public string StaticTextPre = "";           // Kun til Print Job Control. Den statiske tekst der har stået i postition 1.
        public string DBField = "";                 // Kun til Print Job Control. Database feltet der repræsentere metadata templaten.
        public string StaticTextPost = "";          // Kun til Print Job Control. Den statiske tekst der har stået i postition 3.
        public string KeyName = "";                 // Navnet på metadata (fx postion1).
    }
}

namespace ELDANOR.Metadata
{
    /// <summary>
    /// Programs are numbered from 1; None (0) means no program.
    /// </summary>
    public enum MetadataPrograms
    {
        Buanco = 1, 
        SLS_Person = 2, 
        SLS_Kontering = 3, 
        TimeEdit_Employee = 4, 
        TimeEdit_Activity = 5, 
        TimeEdit_Course = 6,
        CasePoint = 7,
        Unik_Pine_Tree_DAM = 8, 
        Axpoint_CreateUpdate = 9,
        None = 0
    }
}

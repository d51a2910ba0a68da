/*
 * SQL Server error numbers by name; declaration order doesn't matter, since every value is
 * explicit.
 */
namespace ELDANOR.Common
{
    public enum SQLExceptionNumbers
    {
        DuplicateKey = 2601, 
        DuplicateKeyConstraint = 2627, 
        SpecifiedMoreThanOnce = 264,
        ColumnIsNotUnique = 2705,
        IndexExists = 1913,
        AllreadyHasDefault = 1781,
        ForeignKeyConstraintExists = 2714,
    }
}

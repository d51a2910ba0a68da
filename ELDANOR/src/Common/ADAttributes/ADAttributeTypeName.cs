/*
 * Names four attribute value kinds, numbered 1 to 4, so 0 matches none.
 */
namespace ELDANOR.Common.ADAttributes
{
    public enum ADAttributeTypeName
    {
        StringValue = 1, 
        IntegerValue = 2, 
        BooleanValue = 3, 
        MultiValue = 4
    }
}

/*
 * Declares an empty public class with no fields, properties or methods.
 */
namespace Sage.FRxDataObjects
{
    public class FRxDataObjectContainer
    {
    }
}

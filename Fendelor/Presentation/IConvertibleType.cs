namespace Fendelor.Presentation
{
    /// <summary>
    /// Marks a type that a UI entity converter can produce.
    /// </summary>
    public interface IConvertibleType
    {
    }
}

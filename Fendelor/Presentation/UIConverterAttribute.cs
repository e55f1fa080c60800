/*
 * Holds a converter's full type name; UIConverterFactory reads it from enum fields and creates
 * that type by name.
 */
using System;
using System.Runtime.InteropServices;

namespace Fendelor.Presentation
{
    [Serializable]
    [ComVisible(true)]
    [AttributeUsage(AttributeTargets.All, AllowMultiple = false, Inherited = true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class UIConverterAttribute : Attribute
    {
        public string FullTypeName { get; set; }

        public UIConverterAttribute(string FullTypeName)
            :
            base()
        {
            this.FullTypeName = FullTypeName;
        }
    }
}

/*
 * Maps an enum value to a converter instance by reading the UIConverterAttribute on the matching
 * enum field and creating the named type.
 */
using System;
using System.Reflection;
using Fendelor.Reflection;

namespace Fendelor.Presentation
{
    public static class UIConverterFactory
    {
        public static IEntityViewConverter<InitialType, ConvertedType>
            GetConverter<InitialType, ConvertedType>(Enum enumOption) where ConvertedType : InitialType
        {
            IEntityViewConverter<InitialType, ConvertedType> retVal = null;
            Type enumType = enumOption.GetType();
            // A combined flags value or an undefined number has no field of that name, so GetField
            // returns null and the method returns null.
            System.Reflection.FieldInfo fieldInfo = enumType.GetField(enumOption.ToString());
            if (fieldInfo != null)
            {
                Attribute[] attributes = Attribute.GetCustomAttributes(fieldInfo, typeof(UIConverterAttribute));
                if (attributes.Length > 0)
                {
                    UIConverterAttribute attribute = (UIConverterAttribute)attributes[0];
                    // If the created object is not null and is not the requested converter type,
                    // this cast throws.
                    retVal = (IEntityViewConverter<InitialType, ConvertedType>)TypeManager.CreateInstance(attribute.FullTypeName);
                }
            }

            return retVal;
        }
    }
}

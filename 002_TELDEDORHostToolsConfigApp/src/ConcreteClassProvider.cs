using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>Names the concrete class that stands for an abstract control where an instance is needed.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ConcreteClassAttribute : Attribute
    {
        public ConcreteClassAttribute(Type concreteType)
        {
            ConcreteType = concreteType;
        }

        public Type ConcreteType { get; private set; }
    }

    /// <summary>
    /// Type description for an abstract control marked with <see cref="ConcreteClassAttribute"/>:
    /// reflection and instance creation use the concrete class, so a designer can show the abstract one.
    /// </summary>
    public class GeneralConcreteClassProvider : TypeDescriptionProvider
    {
        public GeneralConcreteClassProvider()
            : base(TypeDescriptor.GetProvider(typeof(UserControl)))
        {
        }

        static Type ConcreteTypeOf(Type objectType)
        {
            ConcreteClassAttribute attribute = (ConcreteClassAttribute)Attribute.GetCustomAttribute(objectType, typeof(ConcreteClassAttribute), false);
            return (objectType.IsAbstract && attribute != null) ? attribute.ConcreteType : objectType;
        }

        public override Type GetReflectionType(Type objectType, object instance)
        {
            return base.GetReflectionType(ConcreteTypeOf(objectType), instance);
        }

        public override object CreateInstance(IServiceProvider provider, Type objectType, Type[] argTypes, object[] args)
        {
            return base.CreateInstance(provider, ConcreteTypeOf(objectType), argTypes, args);
        }
    }
}

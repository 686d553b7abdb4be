namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>A value with the name it is shown by (in a list or combo box).</summary>
    public class NamedValue<T>
    {
        public NamedValue(string name, T value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; private set; }
        public T Value { get; private set; }

        public override string ToString()
        {
            return Name;
        }
    }
}

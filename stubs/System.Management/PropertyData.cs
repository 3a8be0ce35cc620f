// Stand-in written for this project for WMI (System.Management), which Mono does not implement; not the
// vendor's code. An object's properties by name, read and written through the object itself.
namespace System.Management
{
    public class PropertyDataCollection
    {
        private readonly ManagementBaseObject _owner;

        internal PropertyDataCollection(ManagementBaseObject owner)
        {
            _owner = owner;
        }

        public PropertyData this[string propertyName] => new PropertyData(_owner, propertyName);
    }

    public class PropertyData
    {
        private readonly ManagementBaseObject _owner;

        internal PropertyData(ManagementBaseObject owner, string name)
        {
            _owner = owner;
            Name = name;
        }

        public string Name { get; }

        public object Value
        {
            get => _owner.GetPropertyValue(Name);
            set => _owner[Name] = value;
        }
    }
}

/*
 * Holds a feature name and whether it is enabled; the constructor sets both, and both stay
 * settable afterwards.
 */
namespace TordeNia.Licensing
{
    public class FeatureEnablementInfo
    {
        public FeatureEnablementInfo(string name, bool isEnabled)
        {
            Name = name;
            IsEnabled = isEnabled;
        }

        public string Name { get; set; }
        public bool IsEnabled { get; set; }
    }
}

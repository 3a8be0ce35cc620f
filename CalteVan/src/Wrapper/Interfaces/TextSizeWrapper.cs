/*
 * Three wrapper interfaces. IExtractable extends ISelectable, which is an INotifyPropertyChanged,
 * so extractable items carry an Id, a selection flag, a status and change notification.
 * IModelWrapper exposes a model hash.
 */
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.Wrapper.Interfaces
{
    public interface IExtractable : ISelectable
    {
        string Status { get; set; }
    }

    public interface ISelectable : System.ComponentModel.INotifyPropertyChanged
    {
        string Id { get; }
        bool IsSelected { get; set; }
    }

    public interface IModelWrapper
    {
        int CalculateModelHash();
    }

}

/*
 * Kinds of grid cell, one for each column presentation style.
 */
namespace CalteVan.UIResources
{
    public enum CellType
    {
        SelectedColumn,
        TextColumn,
        ImageColumn,
        StatusColumn
    }
}

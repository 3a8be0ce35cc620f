using System;

namespace TordeNia.Wsus;

/// <summary>
/// Data transfer object for WSUS update categories.
/// </summary>
public class UpdateCategoryDto
{
    /// <summary>
    /// Gets or sets the category ID.
    /// </summary>
    public Guid Id { get; set; }

    /// <summary>
    /// Gets or sets the title of the category.
    /// </summary>
    public string Title { get; set; }

    /// <summary>
    /// Gets or sets the description of the category.
    /// </summary>
    public string? Description { get; set; }

    /// <summary>
    /// Gets or sets whether the category is enabled.
    /// </summary>
    public bool IsEnabled { get; set; }
}

namespace VelbeMex.Model
{
  /// <summary>
  /// One auto-enrol option as the scan dialog lists it: Option names the settings property it
  /// stands for, Enabled its value.
  /// </summary>
  public class AutoEnableOption
  {
    public string ComboboxDisplay { get; set; }
    public bool Enabled { get; set; }
    public string Option { get; set; }
    public bool OptionAvailable { get; set; } = true;
    public string OptionDescription { get; set; }
  }
}

namespace CalteVan.Behaviors
{
    /// <summary>
    /// The mouse gesture that KeyboardClick synthesizes for Space or Enter.
    /// </summary>
    public enum KeyboardClickGesture
    {
        Click,
        DoubleClick
    }
}

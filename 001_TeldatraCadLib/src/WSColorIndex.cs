namespace Teldatra.CadLib
{
    /// <summary>
    /// Indices into WSDataObject.SystemColors for the backgrounds of previews.
    /// </summary>
    public enum WSColorIndex
    {
        SYS_COLOR_3DFACE = WSDataObject.ColorType.Background
    }

    /// <summary>
    /// Indices into WSDataObject.SystemColors under the names of the PLC dialogs.
    /// </summary>
    public enum SystemColorType
    {
        DesignAere = WSDataObject.ColorType.Background
    }
}

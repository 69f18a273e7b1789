// Stands in for the XPTable library (XPTable.Editors): only what 007's list views use.
namespace XPTable.Editors
{
    /// <summary>
    /// When a cell editor starts. The stand-in edits no cells; the value is only kept.
    /// </summary>
    public enum EditStartAction
    {
        CustomKey
    }
}

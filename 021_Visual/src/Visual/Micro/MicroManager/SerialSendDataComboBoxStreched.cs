/*
 * Sizes exactly as its base, filling free toolstrip width.
 */
namespace Visual.Micro.MicroManager
{
    public class SerialSendDataComboBoxStreched : ToolStripComboBoxStreched
    {
    }
}

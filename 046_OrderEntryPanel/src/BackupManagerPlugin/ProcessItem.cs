/*
 * One emulated step: the element ID to update and the text key translated for it.
 */
namespace BackupManagerPlugin
{
    internal sealed class ProcessItem
    {
        public string ID { get; set; }

        public string Text { get; set; }
    }
}

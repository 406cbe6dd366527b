/*
 * Holds a command file name with no setter or constructor, so it stays null.
 */
namespace JALNOLIO_LCM_Web.Models
{
    public class CommandFiles
    {
        public string? CommandFileName { get; }
    }
}

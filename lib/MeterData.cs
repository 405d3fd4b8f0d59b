/*
 * Holds left and right integer levels, both starting at zero.
 */
namespace mitaVia.evranor
{
    public class MeterData
    {
        public int Left { get; set; } = 0;
        public int Right { get; set; } = 0;
    }
}

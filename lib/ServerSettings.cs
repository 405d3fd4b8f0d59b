/*
 * Groups default server values: bitrate 256, Fec off, control port 10001 and receive UDP port
 * 10000.
 */
namespace mitaVia.evranor
{
    public class ServerSettings
    {
        public int Bitrate { get; set; } = 256;
        public bool Fec { get; set; } = false;
        public int ControlServerPort { get; set; } = 10001;
        public int RxUdpPort { get; set; } = 10000;
    }
}

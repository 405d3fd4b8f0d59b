/*
 * Pairs server and source strings, both null until set.
 */
namespace mitaVia.evranor
{
    public class PendingConnection
    {
        public string Server { get; set; }
        public string Source { get; set; }
    }

    
}

namespace HSPI_ZigbeePlus
{
    static class Program
    {
        static HSPI _plugin;

        public static void Main(string[] args)
        {
            _plugin = new HSPI();
            // Connect blocks for the life of the plugin; Terminate runs once it returns.
            _plugin.Connect(args);
            _plugin.Terminate();
        }
    }
}

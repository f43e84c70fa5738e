/*
 * Entry point. It reads the application settings, chooses an Ethernet or serial link to the POS
 * and hands it to a new MobilePosAdapterGateway, then starts the gateway. It keeps the process
 * alive until a key is pressed.
 */
using System;
using System.Configuration;
using System.IO.Ports;
using System.Runtime.InteropServices;
using MPos.ConnectionLayer;

namespace MPosServer.Gateway
{
    class Program
    {
        private static StreamServer streamServer;

        [DllImport("kernel32.dll")]
        private static extern IntPtr GetConsoleWindow();

        [DllImport("user32.dll")]
        private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        /// <summary>
        /// These are the Win32 ShowWindow codes for hiding and showing a window.
        /// </summary>
        const int SW_HIDE = 0;
        const int SW_SHOW = 5;

        static void Main(string[] args)
        {
            string port = ConfigurationManager.AppSettings["Port"];
            // bool.Parse accepts only "true" or "false", in any letter case. Any other
            // ConsoleEnabled value throws before the server starts.
            int showWindow = bool.Parse(ConfigurationManager.AppSettings["ConsoleEnabled"]) ? SW_SHOW : SW_HIDE;
            ShowWindow(GetConsoleWindow(), showWindow);
            // Only the exact value "ethernet" selects the TCP link. Any other Port value is used
            // as a serial port name.
            if (port.Equals("ethernet"))
            {
                streamServer = new EthernetStreamServer();
                ((EthernetStreamServer)streamServer).setIpAddress(ConfigurationManager.AppSettings["EthernetIp"]);
                ((EthernetStreamServer)streamServer).setTcpPort(int.Parse(ConfigurationManager.AppSettings["EthernetPort"]));
            }
            else
            {
                streamServer = new SerialPortStreamServer();
                ((SerialPortStreamServer)streamServer).setPortName(port);
            }
            MobilePosAdapterGateway mobilePosAdapterGateway = new MobilePosAdapterGateway();
            mobilePosAdapterGateway.setPosStreamServer(streamServer);
            mobilePosAdapterGateway.start();
            // Blocks until a key is pressed, and Main then returns.
            Console.ReadKey();
        }
    }
}

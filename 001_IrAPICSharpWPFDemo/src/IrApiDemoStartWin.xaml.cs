/*
 * Start window of a WPF demo: each of three button handlers opens a different demo window modally,
 * and the Loaded handler shows the IR API library version as a title.
 */
using System;
using System.Windows;

using IRAPI_Ns;

namespace IrAPI_CSharpWPFDemo
{
    /// <summary>
    /// Logique d'interaction pour IrApiDemoStartWin.xaml
    /// </summary>
    public partial class IrApiDemoStartWin : Window
    {
        public IrApiDemoStartWin()
        {
            InitializeComponent();
        }

        private void btnIrApiMbRtuDemo_Click(object sender, RoutedEventArgs e)
        {
            IRMBRTUDemoWin0 cDemoIrApiMbRtuW = new IRMBRTUDemoWin0();
            // ShowDialog blocks until the demo window closes, so only one demo at a time is open
            // from this window.
            cDemoIrApiMbRtuW.ShowDialog();
        }

        private void btnIrApiMbTcpDemo_Click(object sender, RoutedEventArgs e)
        {
            IRMTCPDemoWin0 cDemoIrApiMbTcpW = new IRMTCPDemoWin0();
            cDemoIrApiMbTcpW.ShowDialog();
        }

        private void btnIrApiMbUdpDemo_Click(object sender, RoutedEventArgs e)
        {
            IRMUDPDemoWin0 cDemoIrApiMbUdpW = new IRMUDPDemoWin0();
            cDemoIrApiMbUdpW.ShowDialog();
        }

        private void IrApiLibDemoMWin_Loaded(object sender, RoutedEventArgs e)
        {
            // The version comes packed into one unsigned integer, one byte per field.
            uint uIrApiVer = IR_API_Class.IR_GetAPIVersion();

            String IrLibVerMa = ((uIrApiVer >> 24) & 0xFF).ToString();
            String IrLibVerMi = ((uIrApiVer >> 16) & 0xFF).ToString();
            String IrLibVerBu = ((uIrApiVer >> 8) & 0xFF).ToString();
            String IrLibVerRe = ((uIrApiVer) & 0xFF).ToString();

            LbLIrApiLibTitle.Content = "IR API Library v" + IrLibVerMa + "." + IrLibVerMi + "." + IrLibVerBu + "." + IrLibVerRe;
        }
    }
}

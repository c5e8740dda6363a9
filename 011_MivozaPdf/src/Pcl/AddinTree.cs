using System.IO;

using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
    internal class AddinTree
    {
        private Stream stream;
        private EmulatorSet deflater;
        private byte[] buffer = new byte[1 << 14];

        internal AddinTree(Stream stream)
        {
            this.stream = stream;
            deflater = new EmulatorSet(stream, DiskSet.logID, NetworkQueue.activeValues);
        }

        internal void BuildNode(Stream input)
        {
            int read = input.Read(buffer, 0, buffer.Length);
            while (read > 0)
            {
                deflater.SelectProcess(buffer, 0, read);
                read = input.Read(buffer, 0, buffer.Length);
            }
        }

        internal void DisconnectEditor()
        {
            deflater.DeployLine();
            deflater.GenerateTemplate();
            stream.Position = 0;
        }
    }
}

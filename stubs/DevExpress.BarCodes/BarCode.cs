// Stand-in for DevExpress's barcode library (DevExpress.BarCodes.BarCode): the members the payment
// clients call to turn their data into a QR code image file. QRCoder does the encoding and drawing.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using QRCoder;

namespace DevExpress.BarCodes
{
    /// <summary>The kinds of barcode; the payment clients draw QR codes only.</summary>
    public enum Symbology
    {
        QRCode
    }

    public class BarCode
    {
        public Symbology Symbology { get; set; }

        /// <summary>Resolution of the image; one module of the code is Dpi / 24 pixels wide (4 at 96 dpi).</summary>
        public float Dpi { get; set; } = 96;

        /// <summary>The bytes the code carries, encoded in byte mode.</summary>
        public byte[] CodeBinaryData { get; set; }

        /// <summary>Draws the code with a four-module quiet zone and writes it in the given format.</summary>
        public void Save(string fileName, ImageFormat format)
        {
            using (var generator = new QRCodeGenerator())
            using (var data = generator.CreateQrCode(CodeBinaryData, QRCodeGenerator.ECCLevel.M))
            {
                var png = new PngByteQRCode(data).GetGraphic(System.Math.Max(1, (int)(Dpi / 24)));
                if (format.Equals(ImageFormat.Png))
                {
                    File.WriteAllBytes(fileName, png);
                    return;
                }
                using (var image = Image.FromStream(new MemoryStream(png)))
                {
                    image.Save(fileName, format);
                }
            }
        }
    }
}

using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;

namespace Teltatro.Gui.Helpers
{
    /// <summary>
    /// Recompresses and scales stored images; bytes that are no image come back unchanged.
    /// </summary>
    public static class CImaging
    {
        /// <summary>
        /// Re-encodes the image as JPEG at the given quality (0..100).
        /// </summary>
        public static byte[] CompressByImageAlg(byte[] data, int quality)
        {
            return Recode(data, image =>
            {
                ImageCodecInfo jpeg = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Jpeg.Guid);
                using (var parameters = new EncoderParameters(1))
                using (var ms = new MemoryStream())
                {
                    parameters.Param[0] = new EncoderParameter(Encoder.Quality, (long)Math.Max(0, Math.Min(100, quality)));
                    image.Save(ms, jpeg, parameters);
                    return ms.ToArray();
                }
            });
        }

        /// <summary>
        /// Scales the image down by the factor size in both directions, in its own format; 1 keeps
        /// it as it is.
        /// </summary>
        public static byte[] CreateImageNewSize(byte[] data, int size)
        {
            if (size <= 1)
                return data;

            return Recode(data, image =>
            {
                using (var scaled = new Bitmap(image, Math.Max(1, image.Width / size), Math.Max(1, image.Height / size)))
                using (var ms = new MemoryStream())
                {
                    bool encodable = ImageCodecInfo.GetImageEncoders().Any(c => c.FormatID == image.RawFormat.Guid);
                    scaled.Save(ms, encodable ? image.RawFormat : ImageFormat.Png);
                    return ms.ToArray();
                }
            });
        }

        private static byte[] Recode(byte[] data, Func<Image, byte[]> recode)
        {
            if (data == null || data.Length == 0)
                return data;
            Image image;
            try
            {
                image = Image.FromStream(new MemoryStream(data));
            }
            catch (Exception)
            {
                // Not an image (an archive, a document): stored as it is.
                return data;
            }
            using (image)
                return recode(image);
        }
    }
}

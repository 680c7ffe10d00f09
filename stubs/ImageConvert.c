/* Stand-in for the native ImageConvert.dll, a Windows DLL that can't be had here. It reads a BMP
   file and writes its pixels as a JPEG file through stb_image and stb_image_write (libstb-dev). */
#include <stdio.h>
#include <stb/stb_image.h>
#include <stb/stb_image_write.h>

/* Returns 0 on success, 1 when the BMP file can't be read, 2 when it is no BMP or does not decode,
   3 when the JPEG file can't be written. */
int fnConvertBmpToJpeg(const char *bmpFileName, const char *jpegFileName)
{
  char signature[2];
  int width, height, channels, written;
  unsigned char *pixels = NULL;
  FILE *bmpFile = fopen(bmpFileName, "rb");

  if (bmpFile == NULL)
    return 1;
  if (fread(signature, 1, 2, bmpFile) == 2 && signature[0] == 'B' && signature[1] == 'M') {
    rewind(bmpFile);
    pixels = stbi_load_from_file(bmpFile, &width, &height, &channels, 0);
  }
  fclose(bmpFile);
  if (pixels == NULL)
    return 2;
  written = stbi_write_jpg(jpegFileName, width, height, channels, pixels, 90);
  stbi_image_free(pixels);
  return written ? 0 : 3;
}

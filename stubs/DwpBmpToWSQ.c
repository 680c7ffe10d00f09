/* Plain stand-in for the native DwpBmpToWSQ.dll, a Windows DLL that can't be had here. It does no
   WSQ compression: between the WSQ start (FF A0) and end (FF A1) markers it writes the width and
   height (16-bit big-endian), the bit rate (one byte) and the BMP's pixels as 8-bit gray, top row
   first, decoded by stb_image (libstb-dev). */
#include <stdio.h>
#include <string.h>
#include <stb/stb_image.h>

static int fail(char *errMsg, int errMsgLen, int code, const char *message)
{
  if (errMsgLen > 0)
    snprintf(errMsg, errMsgLen, "%s", message);
  return code;
}

/* Returns 0 and sets *wsqLen, or a negative code with its message in errMsg. */
int DwpBmpToWsq(const unsigned char *bmp, int bmpLen, unsigned char *wsq, int maxWsqLen,
                int bitRate, int *wsqLen, char *errMsg, int errMsgLen)
{
  int width, height, channels, size;
  unsigned char *gray;

  if (bmpLen < 2 || bmp[0] != 'B' || bmp[1] != 'M')
    return fail(errMsg, errMsgLen, -1, "DwpBmpToWsq: the buffer is no BMP");
  gray = stbi_load_from_memory(bmp, bmpLen, &width, &height, &channels, 1);
  if (gray == NULL)
    return fail(errMsg, errMsgLen, -2, "DwpBmpToWsq: the BMP does not decode");
  size = width * height;
  if (size + 9 > maxWsqLen) {
    stbi_image_free(gray);
    return fail(errMsg, errMsgLen, -3, "DwpBmpToWsq: the WSQ output exceeds maxWsqLen");
  }
  wsq[0] = 0xFF;
  wsq[1] = 0xA0;
  wsq[2] = width >> 8;
  wsq[3] = width;
  wsq[4] = height >> 8;
  wsq[5] = height;
  wsq[6] = bitRate;
  memcpy(wsq + 7, gray, size);
  wsq[size + 7] = 0xFF;
  wsq[size + 8] = 0xA1;
  stbi_image_free(gray);
  *wsqLen = size + 9;
  return 0;
}

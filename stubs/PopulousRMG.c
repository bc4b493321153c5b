/*
 * Stand-in for PopulousRMG.dll, the native script codec that Script.cs and RandomMap.vb import.
 * The real library is a Windows DLL that can't be had here. This one works on a compiled script
 * of 100 records of 61 bytes (6100 bytes), in place, with an encoding of its own: each byte is
 * XORed with a key that depends on its position. It is not the game's encoding, so only files
 * that this stand-in encoded open as encoded scripts. The build makes it libPopulousRMG.so,
 * which Mono finds beside the assembly for "PopulousRMG.dll".
 */
#define RMS_SIZE 6100

static unsigned char Key(int i)
{
    return (unsigned char)(0xA5 + i * 31);
}

void EncodeRMS(unsigned char *rms)
{
    for (int i = 0; i < RMS_SIZE; i++)
        rms[i] ^= Key(i);
}

void DecodeRMS(unsigned char *rms)
{
    EncodeRMS(rms);
}

/* A plain script's first command byte is 0 to 11; encoded, it becomes 0xA0 to 0xAE. */
int IsRMSEncoded(const unsigned char *rms)
{
    return rms[0] > 11;
}

/* Replacement for the maker's native ACSMS.dll, which can't be had here: only CRC16 is called.
 * It computes the ModBus CRC-16 (reflected polynomial 0xA001) from the start value crc over
 * length bytes from buffer, as CommSMSMain.CalcCRC hands them. */
int CRC16(int crc, const unsigned char *buffer, int length)
{
    int i, bit;

    crc &= 0xFFFF;
    for (i = 0; i < length; i++) {
        crc ^= buffer[i];
        for (bit = 0; bit < 8; bit++)
            crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1;
    }
    return crc;
}

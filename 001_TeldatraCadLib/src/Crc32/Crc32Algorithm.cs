namespace Teldatra.CadLib.Crc32
{
    /// <summary>
    /// Standard CRC-32 (check value 0xCBF43926 for "123456789"), handed on to the Crc32.NET package.
    /// </summary>
    public static class Crc32Algorithm
    {
        public static uint Compute(byte[] input)
        {
            return Force.Crc32.Crc32Algorithm.Compute(input);
        }

        public static uint Compute(byte[] input, int offset, int length)
        {
            return Force.Crc32.Crc32Algorithm.Compute(input, offset, length);
        }
    }
}

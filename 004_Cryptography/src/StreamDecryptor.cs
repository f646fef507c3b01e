/*
 * Reads two flags, a 16-bit header length, the header and a 4-byte XOR key, then moves the rest of
 * the input into a MemoryStream, passing it through de.xx when the second flag is true.
 */
using System.IO;

internal class StreamDecryptor
{
    public static MemoryStream DecryptStream(Stream input)
    {
        BinaryReader reader = new BinaryReader(input);

        reader.ReadBoolean();
        bool isTransformed = reader.ReadBoolean();

        int headerLength = reader.ReadUInt16();
        byte[] header = new byte[headerLength];
        reader.Read(header, 0, headerLength);

        byte[] key = new byte[4];
        reader.Read(key, 0, 4);

        for (int index = 0; index < headerLength; index++)
        {
            // The key repeats every four bytes, so header byte 5 is XORed with key[1].
            header[index] = (byte)(header[index] ^ key[index % 4]);
        }

        // This reads from a separate stream over the header, so the input position does not move,
        // and the string is discarded.
        new BinaryReader(new MemoryStream(header, false)).ReadString();

        MemoryStream output = new MemoryStream();
        if (isTransformed)
        {
            de.xx(reader.BaseStream, output);
        }
        else
        {
            CopyStream(reader.BaseStream, output);
        }

        // The output is rewound so callers read it from the start.
        output.Position = 0L;
        return output;
    }

    private static void CopyStream(Stream source, Stream destination)
    {
        byte[] buffer = new byte[4096];
        int read;
        while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
        {
            destination.Write(buffer, 0, read);
        }
    }

    public StreamDecryptor() { }
}

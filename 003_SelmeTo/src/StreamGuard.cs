/*
 * Rejects a null stream with an InvalidOperationException, otherwise returns the stream as wrapped
 * by StreamWrapper.
 */
using System;
using System.IO;

internal sealed class StreamGuard
{
    internal static Stream ValidateStream(Stream stream)
    {
        if (stream == null)
            throw new InvalidOperationException(ResourceStrings.Get("", 62031));

        return StreamWrapper.Wrap(stream);
    }

    public StreamGuard()
    {
    }
}

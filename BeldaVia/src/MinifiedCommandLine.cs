using System;
using System.Collections;
using System.Text;

namespace BeldaVia
{
  class MinifiedCommandLine
  {
    /// <summary>
    /// Holds the decoded bits in read order, and each Pull method takes from the front, so calls
    /// must match the order the values were packed.
    /// </summary>
    readonly Queue _bits = new Queue();

    public MinifiedCommandLine(string initialValues)
    {
      // BitArray lists each byte's bits least significant first, so byte 0x05 queues true, false,
      // true, then five false.
      foreach (var oneByte in Convert.FromBase64String(initialValues))
      {
        foreach (var bit in new BitArray(new[] { oneByte }))
        {
          _bits.Enqueue(bit);
        }
      }
    }

    internal bool PullBoolean()
    {
      // Queue.Dequeue throws InvalidOperationException once every bit is consumed.
      var item = _bits.Dequeue();
      if (item != null) return (bool)item;
      throw new InvalidOperationException();
    }

    internal byte PullByte()
    {
      var bits = new bool[8];
      for (var i = 0; i < 8; i++)
      {
        bits[i] = PullBoolean();
      }

      // Bits return in the same low-to-high order, so the byte queued comes back unchanged.
      var asBitArray = new BitArray(bits);
      var temp = new byte[1];
      asBitArray.CopyTo(temp, 0);
      return temp[0];
    }

    internal int PullInteger()
    {
      var intAsBytes = new byte[4];
      // The first byte read lands at index 3, so on a little-endian machine bytes 00 00 01 02
      // yield 258.
      for (var i = 3; i >= 0; i--)
      {
        intAsBytes[i] = PullByte();
      }

      return BitConverter.ToInt32(intAsBytes, 0);
    }

    internal string PullString(int length)
    {
      // Length counts UTF-8 bytes, not characters.
      var listOfBytes = new byte[length];
      for (var i = 0; i < length; i++)
      {
        listOfBytes[i] = PullByte();
      }
      return Encoding.UTF8.GetString(listOfBytes);
    }
  }
}

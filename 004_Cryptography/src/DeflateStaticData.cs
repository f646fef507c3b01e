/*
 * Builds the constant tables of the Deflate format and helpers that turn symbol frequencies and
 * code lengths into Huffman codes and lookup trees. The static constructor fills the length and
 * distance base and extra-bit tables. It assigns the fixed code values and lengths to LiteralTree
 * and DistanceTree, then builds CompressionTrees from them through CreateTreePair. For dynamic
 * codes, TreeBuilder derives length-limited code lengths from frequencies, and GenerateCodes turns
 * lengths into canonical code values. BuildHuffmanTree then splits those codes bit by bit into a
 * tree. EncodeCodeLengths packs a length list using the repeat codes 16, 17 and 18.
 */
using System;

// https://tools.ietf.org/html/rfc1951
internal sealed class DeflateStaticData {
    /// <summary>
    /// Order in which the 19 code-length code lengths appear in a dynamic block header, so trailing
    /// entries that are often unused can be left off.
    /// </summary>
    internal static readonly int[] BitLengthOrder = new int[] {16, 17, 18, 0, 8, 7, 9, 6, 10, 5, 11, 4, 12, 3, 13, 2, 14, 1, 15};	

    /// <summary>
    /// Indexed by length code minus 257 (0x101), so entry 0 is code 257.
    /// </summary>
    internal static readonly int[] LengthBases;
    internal static readonly int[] LengthExtraBits;

    static DeflateStaticData() {
        LiteralTree = new eb[288];
        DistanceTree = new eb[32];

        // Entry 28 is 258 for code 285, which needs no extra bits, so LengthExtraBits[28] is left
        // at zero.
        LengthBases = new int[] { 3,  4,  5,  6,  7,  8,  9, 10, 11,       13,  15,  17,       19,  23,  27,  31,       35,  43,  51,  59,       67,  83,  99, 115,      131, 163, 195, 227,       258 };
        LengthExtraBits = new int[29];
        // Codes 0 to 7 keep zero extra bits; from index 8 the count rises by one every four codes:
        // 8-11 get 1, 12-15 get 2, and so on up to 24-27 with 5.
        for (int code = 8, bits = 0; code < 28; code++) {
            if (code % 4 == 0)
                bits++;
            LengthExtraBits[code] = bits;
        }
        {
            DistanceBases = new int[30];
            // Distance codes 0 to 3 cover distances 1 to 4 exactly; after that each pair of codes
            // shares a bit count and the bases double every two codes.
            DistanceBases[ 0]	= 1;	DistanceBases[ 2]	= 3;	DistanceBases[ 4]	= 5;	DistanceBases[ 6]	= 9;	DistanceBases[ 8]	= 17;	DistanceBases[10]	= 33;	DistanceBases[12]	= 65;	DistanceBases[14]	= 129;
            DistanceBases[16]	= 257;	DistanceBases[18]	= 513;	DistanceBases[20]	= 1025;	DistanceBases[22]	= 2049;	DistanceBases[24]	= 4097;	DistanceBases[26]	= 8193;	DistanceBases[28]	= 16385;
            DistanceBases[ 1]	= 2;	DistanceBases[ 3]	= 4;	DistanceBases[ 5]	= 7;	DistanceBases[ 7]	= 13;	DistanceBases[ 9]	= 25;	DistanceBases[11]	= 49;	DistanceBases[13]	= 97;	DistanceBases[15]	= 193;
            DistanceBases[17]	= 385;	DistanceBases[19]	= 769;	DistanceBases[21]	= 1537;	DistanceBases[23]	= 3073;	DistanceBases[25]	= 6145;	DistanceBases[27]	= 12289;DistanceBases[29]	= 24577;

            DistanceExtraBits = new int[30];
            // Codes 4 and 5 get 1 extra bit, 6 and 7 get 2, up to 28 and 29 with 13, which reaches
            // distance 24577 + 8191 = 32768.
            for (int code = 4, bits = 0; code < 30; code++) {
                if (code % 2 == 0) {
                    bits++;
                }
                DistanceExtraBits[code] = bits;
            }
        }

        // 3.2.6. Compression with fixed Huffman codes (BTYPE=01)
        for (var code = 0; code <= 143; code++) {
            // Fixed literal/length code: 0-143 are 8-bit codes from 48, 144-255 are 9-bit codes
            // from 400, 256-279 are 7-bit codes from 0, and 280-287 are 8-bit codes from 192.
            LiteralTree[code].aas = 48 + code;
            LiteralTree[code].aat = 8;
        }
        for (var code = 144; code <= 255; code++) {
            LiteralTree[code].aas = 400 + code - 144;
            LiteralTree[code].aat = 9;
        }
        for (var code = 256; code <= 279; code++) {
            LiteralTree[code].aas = code - 256;
            LiteralTree[code].aat = 7;
        }
        for (var code = 280; code <= 287; code++) {
            LiteralTree[code].aas = 192 + code - 280;
            LiteralTree[code].aat = 8;
        }

        // All 32 fixed distance codes are 5 bits, with the code value equal to the symbol.
        for (var code = 0; code <= 31; code++) {
            DistanceTree[code].aas = code;
            DistanceTree[code].aat = 5;
        }
        // This must come after the loops above, because the trees are built from the aas and aat
        // values they set.
        CompressionTrees = CreateTreePair(LiteralTree, DistanceTree);
    }

    /// <summary>
    /// Total bits for the symbols alone under the given lengths; lengths must have at least as many
    /// entries as frequencies.
    /// </summary>
    internal static int CalculateLiteralBitCost(int[] frequencies, int[] lengths) {
        var total = 0;
        for (var index = 0; index < frequencies.Length; index++) {
            total += frequencies[index]*lengths[index];
        }
        return total;
    }

    /// <summary>
    /// Adds up the cost of both frequency arrays using the fixed-code bit lengths from LiteralTree
    /// and DistanceTree, so the result can be compared with a dynamic block's cost.
    /// </summary>
    internal static int CalculateDistanceBitCost(int[] literalFrequencies, int[] distanceFrequencies) {
        var total = 0;
        for (var index = 0; index < literalFrequencies.Length; index++) {
            total += literalFrequencies[index]*LiteralTree[index].aat;
        }
        for (var index = 0; index < distanceFrequencies.Length; index++) {
            total += distanceFrequencies[index]*DistanceTree[index].aat;
        }
        return total;
    }

    internal static eb[] LiteralTree;
    internal static eb[] DistanceTree;
    internal static ed CompressionTrees;

    /// <summary>
    /// Copies the lengths into fresh entries and fills in their canonical code values; a zero
    /// length leaves the symbol without a code.
    /// </summary>
    internal static eb[] CreateTreeFromLengths(int[] lengths) {
        var codes = new eb[lengths.Length];
        for (var index = 0; index < lengths.Length; index++) {
            codes[index].aat = lengths[index];
        }
        GenerateCodes(codes);
        return codes;
    }

    /// <summary>
    /// Assigns canonical codes: shorter codes come first, and within one length the codes rise with
    /// the symbol index. For lengths {2,1,3,3}, the counts per length are [0,1,1,2] and the first
    /// codes are 0, 2 and 6, so the symbols get 2, 0, 6 and 7. The array must not be empty, because
    /// codes[0] seeds the maximum.
    /// </summary>
    internal static void GenerateCodes(eb[] codes) {
        int index, code;

        var maxLength = codes[0].aat;
        for (index = 1; index < codes.Length; index++) {
            if (maxLength < codes[index].aat) {
                maxLength = codes[index].aat;
            }
        }

        var lengthCounts = new int[maxLength + 1];
        for (index = 0; index < codes.Length; index++) {
            lengthCounts[codes[index].aat]++;
        }

        var nextCodes = new int[maxLength + 1];
        code = 0;
        // Unused symbols were counted at length 0; clearing that count keeps them from moving the
        // first codes.
        lengthCounts[0] = 0;
        for (index = 1; index <= maxLength; index++) {
            // Addition binds tighter than the shift, so this is (code + count) << 1.
            code = code + lengthCounts[index - 1] << 1;
            nextCodes[index] = code;
        }

        // Codes of equal length are handed out in symbol order.
        for (index = 0; index < codes.Length; index++) {
            var length = codes[index].aat;
            if (length != 0) {
                codes[index].aas = nextCodes[length];
                nextCodes[length]++;
            }
        }
    }

    internal static ed CreateTreePair(eb[] literalCodes, eb[] distanceCodes) {
        return new ed {
            aay = BuildHuffmanTree(literalCodes),
            aaz = BuildHuffmanTree(distanceCodes)
        };
    }

    /// <summary>
    /// Only symbols with a positive length are entered; each node carries the symbol's code entry
    /// and its index.
    /// </summary>
    internal static ec BuildHuffmanTree(eb[] codes) {
        var nodes = new TreeNode[codes.Length];
        var count = 0;
        for (var symbol = 0; symbol < codes.Length; symbol++) {
            if (codes[symbol].aat <= 0)
                continue;

            var node = new TreeNode();
            node.Symbol = codes[symbol];
            // The field named Depth holds the symbol index, and a leaf returns it in aav.
            node.Depth = (ushort) symbol;
            nodes[count++] = node;
        }

        return BuildSubtree(nodes, count, 0, 0);
    }

    /// <summary>
    /// Splits the nodes on the bit at the given depth, reading each code from its most significant
    /// bit. A node whose length equals depth and whose value equals prefix becomes a leaf at this
    /// position. Otherwise the children are built with prefix extended by 0 or 1.
    /// </summary>
    private static ec BuildSubtree(TreeNode[] nodes, int count, int prefix, int depth) {
        var zeroNodes = new TreeNode[count];
        var oneNodes = new TreeNode[count];
        var oneCount = 0;
        var zeroCount = 0;

        var result = new ec();
        result.aau = false;
        for (var index = 0; index < count; index++) {
            var node = nodes[index];
            if (node.Symbol.aat == depth && node.Symbol.aas == prefix) {
                result.aau = true;
                result.aav = node.Depth;
            } else {
                // Takes bit number depth counted from the top of the node's own code length.
                if (((node.Symbol.aas >> (node.Symbol.aat - depth - 1)) & 1) != 0) {
                    oneNodes[oneCount++] = node;
                } else {
                    zeroNodes[zeroCount++] = node;
                }
            }
        }
        // Once a leaf matches, the other nodes at this prefix are dropped.
        if (result.aau)
            return result;
        if (zeroCount > 0)
            result.aaw = BuildSubtree(zeroNodes, zeroCount, prefix << 1, depth + 1);
        if (oneCount > 0)
            result.aax = BuildSubtree(oneNodes, oneCount, (prefix << 1) | 1, depth + 1);
        return result;
    }

    /// <summary>
    /// Expects a length code from 257 to 285.
    /// </summary>
    internal static void GetLengthCode(int code, out int baseLength, out int extraBits) {
        baseLength = LengthBases[code - 0x101];
        extraBits = LengthExtraBits[code - 0x101];
    }

    /// <summary>
    /// Finds the largest length base not above length. For length 20 the search misses and lands
    /// before 23, giving index 11 with base 19, so code 268 with extra value 1 in 1 extra bit.
    /// Lengths must lie between 3 and 258.
    /// </summary>
    internal static void FindLengthCode(int length, out int code, out int extraValue, out int extraBits) {
        var index = Array.BinarySearch(LengthBases, length);
        if (index < 0) {
            // A miss returns the complement of the next larger entry's index; subtracting one
            // picks the base just below.
            index = ~index - 1;
        }

        code = index + 0x101;
        extraValue = length - LengthBases[index];
        extraBits = LengthExtraBits[index];
    }

    /// <summary>
    /// Same lookup for distances 1 to 32768: distance 6 falls between bases 5 and 7, giving code 4,
    /// extra value 1 and 1 extra bit.
    /// </summary>
    internal static void FindDistanceCode(int distance, out int code, out int extraValue, out int extraBits) {
        var index = Array.BinarySearch(DistanceBases, distance);
        if (index < 0) {
            index = ~index - 1;
        }

        code = index;
        extraValue = distance - DistanceBases[index];
        extraBits = DistanceExtraBits[index];
    }

    internal static int[] BuildOptimalLengths(int[] frequencies, int maxBits) {
        return TreeBuilder.BuildHuffmanLengths(frequencies, maxBits);
    }

    internal static int[] BuildMaxBits15Lengths(int[] frequencies) {
        return TreeBuilder.BuildHuffmanLengths(frequencies, 15);
    }

    /// <summary>
    /// Extra bits after each repeat code: 16 repeats the previous length 3-6 times, 17 writes 3-10
    /// zeros and 18 writes 11-138 zeros.
    /// </summary>
    internal static int GetRepeatExtraBits(int code) {
        switch (code) {
            case 16:
                return 2;
            case 17:
                return 3;
            case 18:
                return 7;
            default:
                return 0;
        }
    }

    /// <summary>
    /// Each repeat code is followed in the output by its extra value, so the result mixes codes and
    /// their arguments.
    /// </summary>
    internal static int[] EncodeCodeLengths(int[] lengths, int offset, int count) {
        var output = new ea();
        var index = 0;
        while (index < count) {
            if (lengths[offset + index] == 0) {
                var run = 0;
                do {
                    run++;
                } while (index + run < count && run < 138 && lengths[offset + index + run] == 0);

                // Runs of one or two zeros are cheaper written out literally.
                if (run < 3) {
                    if (run >= 1) {
                        output.aar(0);
                    }
                    if (run >= 2) {
                        output.aar(0);
                    }
                } else if (run < 11) {
                    output.aar(17);
                    output.aar(run - 3);
                } else {
                    output.aar(18);
                    output.aar(run - 11);
                }
                index += run;
            } else {
                // The value itself is written first, because code 16 only repeats the previous
                // length.
                var value = lengths[offset + index++];
                output.aar(value);
                var repeat = 0;
                while (index + repeat < count && repeat < 6 && lengths[offset + index + repeat] == value) {
                    repeat++;
                }
                // With fewer than three repeats, index stays put, and each copy is written in a
                // later pass of the loop.
                if (repeat >= 3) {
                    output.aar(16);
                    output.aar(repeat - 3);
                    index += repeat;
                }
            }
        }
        return output.aar();
    }

    internal static readonly int[] DistanceBases;

    /// <summary>
    /// Indexed by distance code, like DistanceBases.
    /// </summary>
    internal static readonly int[] DistanceExtraBits;

    /// <summary>
    /// Computes Huffman code lengths no longer than maxBits using the package-merge method.
    /// </summary>
    private sealed class TreeBuilder {
        internal static int[] BuildHuffmanLengths(int[] frequencies, int maxBits) {
            var symbols = new int[frequencies.Length];
            var sorted = new int[frequencies.Length];
            for (var index = 0; index < symbols.Length; index++) {
                symbols[index] = index;
            }
            Array.Copy(frequencies, sorted, frequencies.Length);
            // Sorts frequencies in ascending order and moves the symbol indices along with them,
            // so each sorted position can be mapped back to its symbol.
            Array.Sort(sorted, symbols);

            int firstUsed;
            for (firstUsed = 0; firstUsed < sorted.Length; firstUsed++) {
                if (sorted[firstUsed] != 0) {
                    break;
                }
            }
            // Zero-frequency symbols sort to the front and are cut off; they keep length 0 in the
            // result.
            var used = new int[sorted.Length - firstUsed];
            Array.Copy(sorted, firstUsed, used, 0, used.Length);

            int[] lengths;
            // A lone used symbol still needs a one-bit code, which package-merge cannot produce.
            if (used.Length == 0) {
                lengths = new int[0];
            } else if (used.Length == 1) {
                lengths = new int[] {1};
            } else {
                lengths = ComputeLimitedLengths(used, maxBits);
            }
            var result = new int[frequencies.Length];
            for (var index = 0; index < lengths.Length; index++) {
                result[symbols[index + firstUsed]] = lengths[index];
            }
            return result;
        }

        /// <summary>
        /// frequencies must be sorted in ascending order and hold at least two entries. For {1,2,3}
        /// with maxBits 2: level 1 merges the package {3} into {1,2,3} to give {1,2,3,3}. Taking 4
        /// items there adds 1 to every symbol and leaves one package. That package means two items
        /// are taken at level 0, adding 1 to the first two symbols, for lengths {2,2,1}.
        /// </summary>
        private static int[] ComputeLimitedLengths(int[] frequencies, int maxBits) {
            var symbolCount = frequencies.Length;
            var levels = new int[maxBits][];
            levels[0] = frequencies;

            // Pairs adjacent items into packages; an odd last item is left out.
            var packages = new int[frequencies.Length/2];
            for (var index = 0; index < packages.Length; index++) {
                packages[index] = frequencies[index*2] + frequencies[index*2 + 1];
            }

            // Each level merges the new packages with the original symbols and is stored for the
            // walk back down.
            for (var level = 1; level < maxBits; level++) {
                var merged = MergeSorted(packages, frequencies);
                levels[level] = merged;
                packages = new int[merged.Length/2];
                for (var index = 0; index < packages.Length; index++) {
                    packages[index] = merged[index*2] + merged[index*2 + 1];
                }
            }

            // Walks from the top level down, starting with 2(n-1) items. Each item that matches
            // the next symbol's frequency adds one bit to that symbol. The packages among them set
            // how many pairs to take at the level below.
            var lengths = new int[symbolCount];
            var take = symbolCount - 1;
            for (var level = maxBits - 1; level >= 0; level--) {
                var items = levels[level];
                var packageCount = 0;
                var symbol = 0;
                for (var item = 0; item < take*2; item++) {
                    // Telling symbols from packages by value works because MergeSorted puts a
                    // symbol ahead of a package of equal weight.
                    if (symbol < frequencies.Length && frequencies[symbol] == items[item]) {
                        lengths[symbol]++;
                        symbol++;
                    } else {
                        packageCount++;
                    }
                }
                take = packageCount;
            }
            return lengths;
        }

        private static int[] MergeSorted(int[] packages, int[] frequencies) {
            var result = new int[packages.Length + frequencies.Length];
            var packageIndex = 0;
            var frequencyIndex = 0;
            var resultIndex = 0;
            while (packageIndex < packages.Length && frequencyIndex < frequencies.Length) {
                // On ties the original frequency goes first, which the walk back in
                // ComputeLimitedLengths relies on.
                if (packages[packageIndex] >= frequencies[frequencyIndex]) {
                    result[resultIndex++] = frequencies[frequencyIndex++];
                } else {
                    result[resultIndex++] = packages[packageIndex++];
                }
            }
            while (packageIndex < packages.Length) {
                result[resultIndex++] = packages[packageIndex++];
            }
            while (frequencyIndex < frequencies.Length) {
                result[resultIndex++] = frequencies[frequencyIndex++];
            }
            return result;
        }
    }

    /// <summary>
    /// Working node for BuildSubtree: the symbol's code entry and, in Depth, the symbol's index.
    /// </summary>
    private struct TreeNode {
        internal eb Symbol;
        internal ushort Depth;
    }
}

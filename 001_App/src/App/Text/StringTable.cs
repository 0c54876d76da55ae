namespace App.Text
{
    /// <summary>
    /// Keeps a fixed set of UTF-8 texts in one byte array, which the static constructor decodes in
    /// place and Load slices per entry on demand. Entry n is read only through Getn, which passes
    /// the index n, a byte offset and a byte count. Entries are packed back to back in index order,
    /// so each offset equals the previous offset plus the previous count. For example, entry 1
    /// starts at 11 because entry 0 covers bytes 0 to 10.
    /// </summary>
    [global::System.Runtime.InteropServices.StructLayout(global::System.Runtime.InteropServices.LayoutKind.Auto, CharSet = global::System.Runtime.InteropServices.CharSet.Auto)]
    internal partial class StringTable
    {
        /// <summary>
        /// The stored bytes are encoded by position. The plain byte at index i was XORed with the
        /// low eight bits of i and with 170, and the static constructor applies the same XOR to
        /// restore it. Because the key depends on absolute position, bytes cannot be moved,
        /// inserted or removed without re-encoding everything after the change and shifting every
        /// later offset in the Get methods. New text belongs at the end, encoded for its final
        /// indices. Any read of this field runs the static constructor first, so code outside the
        /// class only sees decoded bytes. The array stays writable after decoding. A write changes
        /// every entry not yet cached, but leaves already cached strings as they were.
        /// </summary>
        internal static byte[] StringBytes = {249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208,
        196, 211, 213, 221, 203, 234, 205, 221, 217, 219, 221, 215, 225, 218, 214, 192, 211, 229, 249, 229, 167, 221,
        251, 237, 255, 246, 230, 242, 175, 226, 235, 232, 214, 255, 233, 241, 245, 241, 248, 208, 242, 245, 244, 245,
        227, 184, 243, 248, 249, 169, 191, 187, 170, 139, 129, 152, 159, 131, 143, 192, 178, 146, 134, 138, 129, 155,
        137, 156, 217, 170, 150, 145, 152, 177, 155, 145, 131, 130, 179, 149, 129, 171, 136, 169, 170, 166, 170, 137, 163,
        163, 161, 172, 164, 162, 132, 171, 171, 180, 190, 187, 173, 183, 176, 178, 154, 160, 188, 165, 161, 144, 190, 166,
        184, 108, 66, 90, 68, 14, 70, 95, 13, 71, 78, 80, 85, 95, 9, 103, 31, 102, 124, 81, 77, 82, 94, 94, 16, 96,
        70, 94, 95, 83, 69, 104, 87, 127, 98, 100, 109, 125, 83, 62, 110, 90, 54, 66, 79, 74, 87, 88, 53, 70, 120, 116,
        112, 123, 113, 104, 65, 102, 118, 98, 124, 127, 121, 117, 121, 54, 15, 13, 31, 11, 3, 3, 29, 15, 6, 14, 21, 58,
        35, 5, 17, 27, 55, 25, 0, 27, 13, 32, 62, 38, 32, 38, 20, 24, 19, 27, 7, 22, 8, 28, 26, 24, 42, 34, 41, 45,
        49, 110, 34, 53, 18, 55, 32, 40, 123, 49, 42, 126, 58, 49, 45, 38, 42, 126, 1, 55, 36, 39, 34, 197, 217, 204,
        137, 199, 220, 140, 200, 207, 211, 212, 216, 136, 244, 193, 215, 204, 222, 202, 153, 214, 222, 202, 216, 146, 221, 223,
        197, 150, 196, 193, 197, 250, 228, 250, 253, 235, 235, 201, 200, 176, 178, 179, 184, 180, 180, 169, 199, 170, 221, 219,
        180, 170, 175, 174, 216, 191, 209, 165, 164, 210, 186, 165, 167, 172, 173, 223, 175, 173, 223, 219, 175, 167, 212, 212,
        210, 165, 161, 212, 167, 204, 185, 213, 205, 189, 207, 201, 208, 198, 181, 193, 195, 219, 206, 197, 204, 139, 230, 138,
        141, 255, 248, 249, 252, 132, 133, 246, 133, 131, 133, 149, 176, 187, 181, 172, 182, 169, 186, 174, 146, 162, 182, 162,
        176, 162, 190, 187, 187, 10, 92, 73, 90, 14, 76, 77, 67, 65, 70, 76, 77, 67, 67, 79, 75, 85, 88, 83, 25,
        85, 81, 83, 94, 89, 19, 94, 84, 89, 23, 89, 84, 126, 121, 97, 113, 46, 103, 109, 126, 34, 122, 111, 116, 40, 41,
        50, 49, 52, 44, 44, 55, 44, 44, 46, 51, 36, 42, 64, 47, 70, 43, 55, 39, 90, 69, 60, 27, 15, 11, 5, 3, 5,
        67, 9, 15, 0, 8, 55, 17, 8, 26, 12, 28, 25, 6, 40, 4, 2, 22, 35, 5, 4, 22, 0, 16, 45, 50, 104, 61, 55,
        63, 41, 30, 54, 49, 33, 53, 35, 32, 61, 23, 59, 47, 49, 54, 13, 43, 46, 60, 38, 54, 55, 40, 118, 37, 53, 33,
        195, 196, 228, 204, 201, 143, 143, 141, 212, 204, 204, 212, 203, 194, 132, 213, 200, 210, 219, 220, 158, 219, 217, 209,
        198, 210, 209, 194, 221, 232, 214, 220, 238, 212, 220, 224, 237, 228, 216, 228, 239, 230, 193, 237, 234, 232, 243, 165,
        238, 233, 249, 253, 247, 241, 251, 201, 224, 242, 244, 248, 248, 240, 213, 249, 134, 132, 159, 201, 189, 163, 173, 129,
        142, 140, 151, 193, 178, 183, 165, 137, 150, 148, 143, 217, 173, 179, 220, 169, 128, 146, 153, 157, 159, 153, 147, 180,
        166, 167, 167, 190, 238, 162, 163, 169, 171, 165, 185, 225, 178, 174, 162, 129, 159, 157, 153, 140, 146, 139, 131, 142,
        154, 156, 135, 142, 133, 131, 134, 156, 97, 110, 123, 118, 109, 96, 121, 99, 118, 111, 101, 119, 99, 107, 22, 122,
        114, 122, 107, 102, 119, 114, 108, 113, 123, 118, 116, 110, 101, 126, 110, 112, 90, 71, 73, 74, 75, 80, 67, 95,
        70, 70, 82, 94, 82, 85, 69, 65, 83, 85, 95, 70, 81, 79, 89, 79, 83, 71, 89, 94, 88, 72, 92, 84, 57,
        52, 39, 59, 42, 42, 62, 50, 43, 39, 53, 50, 34, 71, 73, 69, 89, 74, 72, 87, 57, 26, 18, 24, 0, 18, 28,
        48, 0, 22, 29, 25, 43, 41, 36, 44, 13, 46, 63, 37, 3, 53, 33, 40, 42, 38, 38, 41, 63, 123, 59, 56, 45,
        55, 9, 13, 30, 7, 63, 37, 55, 59, 116, 32, 196, 217, 205, 197, 199, 220, 201, 201, 130, 243, 143, 237, 233, 209,
        193, 215, 212, 210, 223, 209, 202, 234, 236, 241, 230, 220, 196, 208, 218, 151, 193, 219, 248, 238, 233, 229, 231, 252,
        233, 233, 162, 236, 246, 228, 244, 233, 237, 226, 242, 239, 184, 201, 177, 211, 206, 205, 222, 199, 255, 229, 247, 251,
        180, 231, 143, 138, 132, 128, 157, 138, 136, 205, 178, 204, 172, 177, 170, 179, 139, 145, 155, 151, 216, 169, 209, 179,
        186, 152, 151, 128, 177, 159, 146, 180, 155, 152, 167, 162, 187, 186, 167, 160, 162, 190, 132, 166, 165, 145, 169, 180,
        173, 177, 179, 180, 182, 139, 177, 179, 176, 178, 164, 182, 162, 129, 185, 164, 189, 161, 67, 68, 70, 9, 92, 64,
        64, 65, 77, 85, 69, 83, 118, 107, 118, 74, 86, 87, 87, 79, 91, 77, 108, 18, 126, 19, 66, 94, 90, 91,
        91, 66, 111, 121, 71, 123, 106, 106, 126, 95, 109, 118, 116, 104, 104, 96, 75, 119, 126, 126, 106, 57, 108, 112,
        105, 105, 123, 125, 119, 92, 121, 115, 113, 54, 95, 91, 70, 59, 7, 28, 7, 77, 15, 2, 14, 0, 1, 2, 9, 0,
        20, 15, 40, 11, 27, 43, 14, 28, 22, 22, 52, 24, 5, 22, 22, 25, 47, 47, 24, 59, 43, 111, 56, 63, 35, 39, 37,
        97, 52, 46, 55, 46, 122, 54, 57, 55, 63, 56, 49, 56, 60, 39, 17, 50, 34, 62, 34, 48, 254, 194, 197, 204, 253,
        219, 205, 223, 214, 247, 210, 192, 194, 206, 202, 194, 154, 200, 204, 216, 204, 203, 156, 201, 219, 222, 213, 240, 213,
        195, 221, 195, 239, 223, 225, 228, 235, 220, 248, 226, 242, 215, 242, 224, 226, 238, 234, 226, 186, 232, 236, 246, 238,
        191, 232, 244, 255, 246, 212, 240, 239, 219, 251, 230, 153, 167, 129, 132, 135, 155, 160, 130, 145, 144, 192, 141, 143, 138,
        141, 145, 210, 158, 128, 154, 146, 138, 152, 148, 156, 148, 208, 158, 128, 146, 134, 155, 163, 172, 160, 189, 231, 131, 163,
        190, 177, 143, 169, 172, 175, 179, 136, 170, 169, 168, 248, 181, 183, 178, 181, 169, 158, 188, 163, 162, 154, 190, 185, 188,
        94, 123, 107, 100, 79, 87, 109, 78, 65, 76, 85, 79, 82, 119, 75, 86, 83, 79, 81, 86, 80, 114, 93, 69, 18, 82,
        83, 82, 89, 66, 90, 65, 42, 123, 103, 122, 103, 123, 101, 98, 108, 35, 115, 104, 124, 98, 73, 100, 98, 88, 116, 112,
        110, 76, 117, 103, 119, 94, 113, 105, 54, 118, 119, 118, 5, 30, 6, 29, 78, 0, 30, 9, 7, 17, 64, 18, 15, 29,
        1, 40, 27, 3, 40, 22, 13, 22, 8, 20, 29, 29, 61, 16, 14, 87, 4, 26, 57, 34, 60, 32, 33, 33, 108, 62, 43,
        57, 37, 18, 50, 53, 37, 49, 63, 60, 33, 20, 63, 39, 12, 50, 33, 58, 36, 56, 57, 57, 25, 52, 210, 139, 219, 221,
        220, 206, 216, 200, 197, 218, 128, 209, 201, 212, 205, 209, 211, 212, 214, 153, 205, 214, 198, 216, 225, 199, 194, 208, 194,
        210, 211, 204, 199, 234, 240, 202, 226, 230, 252, 222, 235, 249, 229, 204, 231, 255, 164, 246, 238, 233, 249, 237, 251,
        248, 229, 189, 253, 225, 244, 244, 228, 183, 231, 252, 144, 142, 165, 128, 128, 173, 141, 129, 131, 141, 131, 132, 171,
        142, 138, 140, 151, 154, 148, 217, 156, 158, 144, 156, 156, 144, 149, 162, 130, 150, 128, 128, 185, 232, 250, 249, 224,
        130, 173, 191, 165, 170, 174, 140, 167, 181, 163, 172, 180, 150, 185, 171, 185, 182, 178, 141, 145, 154, 190, 165, 164,
        182, 176, 180, 83, 11, 69, 72, 92, 72, 69, 67, 2, 81, 65, 85, 67, 104, 82, 64, 72, 85, 81, 94, 86,
        75, 113, 92, 64, 84, 89, 95, 102, 116, 123, 67, 111, 121, 102, 96, 105, 103, 120, 45, 111, 98, 114, 102, 111,
        105, 36, 119, 123, 111, 125, 58, 40, 47, 50, 74, 115, 97, 126, 120, 120, 112, 103, 66, 11, 25, 6, 0, 0, 8,
        32, 2, 17, 16, 44, 8, 11, 14, 16, 50, 27, 9, 22, 16, 16, 24, 92, 17, 29, 0, 3, 81, 26, 30, 25, 28,
        62, 28, 41, 59, 32, 38, 34, 42, 15, 34, 50, 38, 47, 41, 19, 36, 40, 53, 49, 55, 57, 127, 49, 60, 32,
        52, 57, 63, 1, 54, 38, 59, 195, 197, 207, 249, 226, 248, 205, 223, 204, 202, 206, 198, 134, 247, 139, 233, 237,
        218, 202, 215, 215, 209, 219, 233, 218, 193, 213, 194, 222, 216, 216, 209, 198, 228, 251, 250, 194, 230, 225, 228,
        246, 212, 225, 243, 232, 238, 234, 226, 186, 239, 240, 235, 251, 236, 244, 242, 254, 247, 176, 253, 249, 228, 231,
        181, 134, 130, 133, 128, 154, 184, 141, 159, 140, 138, 142, 134, 178, 143, 150, 128, 137, 147, 151, 149, 154, 178,
        157, 143, 149, 154, 158, 166, 151, 133, 154, 156, 164, 172, 232, 189, 166, 189, 169, 190, 170, 172, 172, 165, 230,
        170, 165, 183, 189, 178, 182, 142, 191, 173, 178, 180, 188, 180, 132, 185, 164, 178, 167, 189, 69, 71, 76, 121,
        98, 120, 77, 95, 76, 74, 78, 70, 6, 83, 76, 87, 95, 72, 80, 86, 82, 91, 28, 109, 29, 127, 19, 9,
        6, 25, 125, 91, 108, 100, 73, 106, 109, 96, 121, 99, 118, 77, 117, 108, 100, 98, 118, 68, 121, 120, 119, 108,
        112, 107, 60, 115, 103, 126, 114, 116, 100, 83, 113, 102, 9, 25, 1, 25, 26, 6, 3, 3, 32, 17, 15, 10, 3,
        21, 75, 35, 57, 54, 39, 53, 23, 18, 21, 9, 33, 7, 31, 1, 37, 3, 27, 5, 6, 34, 37, 32, 58, 2, 45,
        63, 41, 38, 52, 15, 41, 103, 55, 60, 55, 57, 55, 53, 45, 127, 58, 50, 39, 61, 52, 31, 57, 119, 53, 54,
        201, 196, 221, 199, 218, 143, 202, 194, 215, 205, 196, 238, 212, 195, 193, 215, 154, 207, 193, 201, 219, 159, 212, 220,
        196, 214, 144, 223, 217, 195, 148, 198, 255, 251, 248, 230, 252, 251, 233, 233, 204, 236, 160, 238, 244, 227, 225,
        247, 186, 253, 247, 236, 240, 251, 208, 242, 245, 250, 254, 177, 229, 226, 247, 246, 143, 142, 140, 140, 138, 193,
        160, 130, 133, 138, 142, 193, 128, 134, 141, 137, 159, 159, 212, 217, 147, 144, 143, 137, 210, 159, 153, 154, 147,
        155, 141, 213, 163, 165, 171, 166, 188, 189, 169, 174, 182, 227, 181, 178, 163, 181, 228, 164, 180, 191, 248, 169,
        191, 172, 175, 170, 189, 161, 180, 241, 181, 184, 185, 183, 67, 69, 73, 93, 71, 64, 66, 3, 99, 83, 80, 77,
        79, 68, 69, 81, 83, 84, 86, 25, 80, 94, 81, 88, 18, 68, 81, 66, 22, 89, 91, 65, 42, 109, 103, 124, 96,
        107, 32, 45, 108, 108, 116, 33, 99, 105, 101, 103, 118, 126, 124, 57, 113, 109, 60, 105, 122, 118, 48, 125, 127, 116,
        113, 123, 25, 14, 72, 10, 1, 11, 9, 77, 21, 2, 19, 65, 15, 9, 7, 10, 8, 9, 29, 26, 10, 81, 58, 20,
        0, 30, 80, 21, 25, 18, 7, 85, 36, 36, 60, 105, 38, 46, 58, 40, 98, 51, 37, 51, 43, 46, 55, 54, 51, 52,
        54, 121, 42, 48, 124, 60, 49, 48, 53, 34, 37, 119, 32, 61, 195, 216, 136, 200, 222, 223, 192, 196, 193, 194, 212, 200,
        201, 201, 138, 240, 201, 222, 202, 153, 218, 208, 217, 206, 146, 221, 223, 197, 150, 223, 213, 195, 239, 171, 248, 236,
        252, 226, 229, 254, 241, 234, 239, 239, 166, 243, 235, 165, 251, 248, 251, 252, 237, 236, 188, 233, 250, 250, 227, 177,
        247, 231, 228, 249, 131, 136, 137, 157, 135, 128, 130, 195, 163, 147, 137, 193, 144, 130, 150, 150, 147, 148, 150, 217,
        151, 140, 220, 137, 157, 156, 208, 158, 154, 147, 212, 148, 164, 175, 232, 167, 161, 239, 160, 162, 172, 164, 165, 179,
        230, 180, 177, 181, 170, 180, 170, 173, 187, 187, 252, 191, 171, 243, 164, 185, 179, 247, 167, 176, 88, 93, 77, 91,
        0, 118, 67, 88, 80, 3, 85, 82, 67, 85, 74, 68, 87, 94, 24, 88, 80, 91, 28, 92, 66, 67, 92, 88, 85, 86,
        64, 92, 101, 101, 40, 97, 111, 121, 105, 45, 110, 108, 103, 102, 99, 99, 36, 108, 116, 59, 121, 119, 113, 107, 116,
        120, 96, 51, 121, 127, 101, 99, 117, 123, 9, 14, 72, 65, 11, 6, 24, 5, 7, 17, 64, 14, 8, 71, 16, 13, 31,
        91, 11, 24, 19, 26, 92, 16, 19, 16, 24, 24, 24, 18, 84, 26, 56, 107, 41, 105, 42, 38, 42, 43, 39, 49, 37, 47,
        50, 103, 41, 36, 57, 51, 49, 55, 59, 118, 124, 60, 60, 55, 112, 37, 62, 62, 39, 117, 203, 219, 193, 137, 199, 193,
        223, 217, 195, 205, 195, 196, 134, 207, 197, 214, 154, 217, 221, 220, 208, 159, 216, 212, 193, 208, 223, 223, 216, 210, 215,
        193, 239, 239, 166, 197, 225, 232, 235, 228, 236, 228, 160, 238, 243, 243, 199, 234, 244, 245, 253, 250, 234, 246, 243, 243, 178,
        246, 254, 245, 243, 243, 180, 224, 132, 142, 144, 153, 139, 140, 152, 136, 134, 143, 153, 179, 131, 132, 129, 140, 140, 158,
        156, 217, 139, 145, 157, 136, 134, 155, 159, 131, 159, 141, 145, 145, 234, 166, 173, 186, 189, 174, 171, 168, 177, 227, 183,
        169, 175, 171, 161, 229, 180, 180, 172, 249, 178, 176, 187, 186, 183, 183, 240, 184, 184, 150, 186, 245, 95, 69, 77, 81, 94,
        74, 79, 89, 71, 71, 0, 68, 84, 85, 75, 87, 26, 84, 91, 90, 75, 77, 78, 88, 86, 19, 95, 95, 22, 67,
        92, 80, 42, 104, 103, 103, 96, 106, 111, 121, 107, 108, 110, 83, 105, 107, 97, 37, 115, 104, 56, 119, 113, 107, 60,
        110, 103, 99, 96, 126, 100, 99, 113, 113, 74, 9, 17, 73, 26, 7, 5, 30, 66, 16, 5, 19, 16, 2, 22, 69,
        14, 2, 8, 28, 43, 12, 25, 15, 82, 23, 25, 2, 21, 24, 26, 27, 47, 40, 60, 44, 42, 111, 40, 56, 39, 99, 52,
        46, 102, 38, 100, 40, 63, 40, 43, 56, 57, 54, 50, 58, 114, 49, 49, 50, 61, 59, 59, 50, 138, 194, 198, 137, 218,
        199, 201, 141, 227, 243, 233, 244, 213, 194, 214, 133, 222, 210, 203, 218, 209, 209, 210, 216, 209, 199, 213, 213, 150,
        211, 193, 208, 170, 255, 231, 169, 239, 175, 225, 232, 241, 240, 225, 230, 239, 233, 227, 165, 248, 250, 251, 242, 242,
        240, 251, 189, 251, 253, 176, 229, 254, 242, 180, 230, 143, 153, 158, 140, 156, 182, 131, 152, 144, 195, 144, 128, 149,
        148, 147, 138, 136, 159, 216, 145, 159, 140, 220, 152, 138, 131, 153, 131, 147, 147, 212, 148, 164, 175, 232, 164, 187,
        188, 184, 237, 160, 166, 224, 162, 174, 166, 170, 162, 191, 191, 248, 187, 187, 185, 179, 175, 183, 243, 169, 190, 163,
        247, 183, 180, 68, 11, 68, 70, 73, 70, 66, 13, 67, 68, 65, 72, 72, 9, 4, 118, 95, 94, 24, 74, 91, 92,
        72, 84, 93, 93, 16, 94, 88, 23, 100, 84, 121, 120, 127, 102, 124, 107, 44, 78, 109, 110, 112, 109, 99, 127, 109, 113,
        99, 59, 121, 119, 122, 63, 89, 101, 98, 122, 98, 112, 98, 126, 123, 123, 68, 63, 0, 12, 78, 31, 13, 30, 17, 20,
        15, 19, 2, 71, 7, 13, 27, 21, 31, 28, 94, 25, 29, 20, 30, 22, 20, 95, 86, 62, 18, 85, 62, 35, 33, 58,
        110, 32, 47, 46, 55, 49, 51, 97, 47, 41, 100, 55, 63, 40, 40, 54, 48, 44, 57, 125, 38, 60, 112, 48, 118, 59,
        59, 50, 195, 197, 136, 200, 218, 219, 201, 192, 210, 215, 128, 200, 210, 135, 201, 192, 219, 213, 203, 153, 210, 208, 219,
        212, 220, 147, 214, 208, 223, 219, 209, 209, 164, 223, 224, 236, 174, 255, 237, 254, 241, 244, 239, 243, 226, 167, 231, 237,
        251, 245, 255, 252, 190, 249, 253, 244, 254, 246, 244, 177, 242, 226, 241, 181, 158, 132, 200, 157, 134, 138, 204, 157, 131, 144,
        147, 150, 137, 149, 128, 197, 146, 154, 142, 144, 144, 152, 220, 159, 151, 150, 158, 209, 131, 132, 145, 145, 234, 162, 166,
        233, 186, 167, 169, 237, 178, 162, 179, 181, 232, 231, 141, 163, 250, 175, 176, 176, 173, 255, 179, 190, 177, 166, 162, 162,
        246, 190, 186, 245, 88, 78, 91, 89, 65, 65, 95, 72, 2, 87, 79, 1, 71, 7, 72, 74, 93, 82, 86, 25, 95, 75,
        72, 88, 95, 67, 68, 17, 95, 67, 20, 88, 111, 106, 102, 122, 46, 99, 99, 106, 107, 109, 32, 103, 103, 110, 104, 96,
        126, 53, 65, 118, 107, 109, 60, 104, 97, 118, 98, 127, 119, 122, 113, 53, 2, 10, 27, 73, 12, 10, 9, 3, 66, 15,
        15, 2, 13, 2, 0, 69, 21, 14, 12, 89, 17, 25, 92, 9, 26, 22, 80, 2, 15, 4, 0, 16, 39, 107, 42, 44,
        45, 46, 57, 62, 39, 99, 47, 39, 102, 51, 43, 42, 122, 54, 57, 55, 39, 127, 58, 60, 59, 63, 53, 53, 118,
        59, 59, 50, 195, 197, 136, 200, 218, 219, 201, 192, 210, 215, 211, 143, 134, 254, 203, 208, 154, 204, 209, 213, 210, 159,
        210, 216, 215, 215, 144, 197, 217, 151, 220, 212, 252, 238, 168, 240, 225, 250, 254, 173, 228, 234, 242, 236, 100, 7,
        29, 246, 186, 250, 252, 244, 247, 241, 245, 238, 230, 225, 241, 229, 249, 229, 180, 231, 143, 152, 141, 157, 206, 155,
        132, 136, 194, 150, 147, 132, 148, 201, 176, 141, 147, 136, 216, 152, 142, 143, 144, 148, 145, 146, 132, 152, 153, 153,
        212, 156, 185, 235, 166, 166, 186, 239, 173, 161, 174, 172, 183, 164, 162, 231, 176, 170, 250, 183, 183, 190, 183, 177,
        252, 188, 182, 183, 185, 165, 191, 184, 186, 180, 70, 11, 93, 90, 75, 93, 95, 3, 118, 75, 69, 1, 83, 84, 65,
        87, 26, 83, 89, 74, 30, 81, 83, 73, 18, 80, 95, 92, 70, 91, 81, 65, 111, 111, 40, 125, 102, 106, 44, 96,
        99, 113, 107, 100, 114, 39, 96, 100, 110, 122, 56, 106, 123, 107, 105, 109, 50, 114, 126, 117, 54, 100, 124, 122, 31, 7,
        12, 73, 2, 0, 11, 4, 12, 67, 20, 14, 70, 16, 19, 18, 84, 15, 76, 21, 17, 24, 21, 19, 92, 16, 31, 28,
        86, 22, 26, 17, 106, 40, 39, 36, 62, 35, 41, 57, 39, 99, 52, 41, 35, 103, 55, 32, 46, 46, 40, 121, 46, 62,
        59, 56, 124, 7, 39, 62, 123, 49, 53, 54, 222, 196, 218, 137, 207, 218, 216, 197, 199, 205, 212, 200, 197, 198, 208,
        204, 213, 213, 152, 208, 205, 159, 210, 210, 198, 147, 195, 212, 194, 194, 196, 149, 236, 228, 250, 169, 250, 231, 229,
        254, 162, 246, 243, 228, 244, 171, 164, 228, 244, 255, 184, 240, 237, 191, 238, 248, 227, 230, 249, 227, 243, 243, 180,
        243, 133, 153, 200, 133, 129, 136, 133, 131, 204, 183, 151, 142, 203, 129, 133, 134, 142, 148, 138, 217, 159, 138, 136,
        149, 151, 157, 132, 152, 149, 150, 128, 156, 165, 165, 232, 175, 175, 166, 160, 168, 166, 237, 129, 175, 230, 162, 182,
        183, 181, 169, 248, 182, 189, 188, 169, 175, 160, 182, 180, 241, 161, 190, 160, 189, 67, 69, 8, 93, 70, 74, 12, 75, 75,
        91, 0, 82, 67, 84, 87, 76, 85, 85, 20, 25, 91, 17, 91, 19, 18, 64, 85, 64, 67, 82, 90, 86, 111, 43, 102,
        124, 99, 109, 105, 127, 113, 47, 32, 117, 111, 106, 97, 106, 111, 111, 56, 124, 106, 124, 50, 73, 101, 124, 61, 119, 119,
        116, 96, 122, 24, 75, 9, 28, 26, 7, 9, 3, 22, 10, 3, 0, 18, 14, 11, 11, 90, 18, 11, 89, 12, 26, 13,
        8, 27, 1, 21, 21, 88, 87, 33, 6, 47, 47, 104, 43, 55, 111, 13, 29, 11, 99, 52, 46, 102, 46, 42, 33, 51,
        56, 57, 45, 59, 127, 40, 53, 51, 39, 112, 99, 16, 22, 116, 54, 197, 207, 205, 137, 199, 220, 140, 195, 199, 198, 196,
        196, 194, 137, 231, 202, 215, 214, 221, 215, 202, 138, 143, 140, 135, 128, 131, 243, 129, 142, 141, 130, 203, 179, 201, 184,
        202, 206, 187, 184, 198, 181, 180, 184, 190, 178, 189, 189, 220, 169, 217, 220, 221, 169, 165, 217, 162, 165, 210, 211, 163,
        162, 164, 165, 222, 223, 170, 220, 222, 222, 173, 218, 218, 210, 161, 162, 163, 166, 214, 164, 207, 200, 200, 205, 191, 185,
        203, 205, 180, 203, 195, 198, 196, 193, 196, 183, 253, 252, 253, 136, 246, 172, 184, 190, 236, 176, 182, 166};
        /// <summary>
        /// Holds one slot per Get method, indices 0 to 153. The length must grow with every added
        /// entry, or Load throws IndexOutOfRangeException when it stores into the new slot. A null
        /// slot means the entry is not loaded yet. An entry with a count of zero caches the empty
        /// string, which is not null, so it is also decoded only once.
        /// </summary>
        internal static string[] StringCache = new string[154];
        /// <summary>
        /// Decodes count bytes starting at offset as UTF-8 and stores the result in slot index. The
        /// count is in bytes, not characters, so a text holding multi-byte characters comes out
        /// shorter than count. If offset and count reach past the end of StringBytes, GetString
        /// throws ArgumentOutOfRangeException and nothing is cached. Byte runs that are not valid
        /// UTF-8 are not rejected; Encoding.UTF8 replaces them with U+FFFD.
        /// </summary>
        private static string Load(int index, int offset, int count)
        {
            string value = global::System.Text.Encoding.UTF8.GetString(StringBytes, offset, count);
            // There is no lock here. Two threads asking for the same uncached entry can both
            // decode it, and each stores an equal string, with the later write replacing the
            // earlier one. Callers can therefore receive different instances with the same
            // content, and only a comparison by value treats them as the same text.
            StringCache[index] = value;
            return value;
        }
        public static string Get0()
        {
            // The ?? returns the cached string when the slot is filled, and otherwise decodes and
            // caches it, so each entry is normally decoded once per process. Entry 0 starts at the
            // beginning of the array and spans 11 bytes.
            return StringCache[0] ?? Load(0, 0, 11);
        }
        public static string Get1()
        {
            return StringCache[1] ?? Load(1, 11, 9);
        }
        public static string Get2()
        {
            return StringCache[2] ?? Load(2, 20, 16);
        }
        public static string Get3()
        {
            return StringCache[3] ?? Load(3, 36, 11);
        }
        public static string Get4()
        {
            return StringCache[4] ?? Load(4, 47, 17);
        }
        public static string Get5()
        {
            return StringCache[5] ?? Load(5, 64, 3);
        }
        public static string Get6()
        {
            return StringCache[6] ?? Load(6, 67, 21);
        }
        public static string Get7()
        {
            return StringCache[7] ?? Load(7, 88, 21);
        }
        public static string Get8()
        {
            return StringCache[8] ?? Load(8, 109, 15);
        }
        public static string Get9()
        {
            return StringCache[9] ?? Load(9, 124, 4);
        }
        public static string Get10()
        {
            return StringCache[10] ?? Load(10, 128, 14);
        }
        public static string Get11()
        {
            return StringCache[11] ?? Load(11, 142, 95);
        }
        public static string Get12()
        {
            return StringCache[12] ?? Load(12, 237, 14);
        }
        public static string Get13()
        {
            return StringCache[13] ?? Load(13, 251, 18);
        }
        public static string Get14()
        {
            return StringCache[14] ?? Load(14, 269, 25);
        }
        public static string Get15()
        {
            return StringCache[15] ?? Load(15, 294, 36);
        }
        public static string Get16()
        {
            return StringCache[16] ?? Load(16, 330, 36);
        }
        public static string Get17()
        {
            return StringCache[17] ?? Load(17, 366, 9);
        }
        public static string Get18()
        {
            return StringCache[18] ?? Load(18, 375, 23);
        }
        public static string Get19()
        {
            // A count of 0 makes this entry the empty string, occupying no bytes. That is why
            // entry 20 starts at the same offset, 398.
            return StringCache[19] ?? Load(19, 398, 0);
        }
        public static string Get20()
        {
            // Starts where entry 19 starts, because entry 19 is empty.
            return StringCache[20] ?? Load(20, 398, 32);
        }
        public static string Get21()
        {
            return StringCache[21] ?? Load(21, 430, 12);
        }
        public static string Get22()
        {
            return StringCache[22] ?? Load(22, 442, 2);
        }
        public static string Get23()
        {
            return StringCache[23] ?? Load(23, 444, 2);
        }
        public static string Get24()
        {
            return StringCache[24] ?? Load(24, 446, 16);
        }
        public static string Get25()
        {
            return StringCache[25] ?? Load(25, 462, 12);
        }
        public static string Get26()
        {
            return StringCache[26] ?? Load(26, 474, 13);
        }
        public static string Get27()
        {
            return StringCache[27] ?? Load(27, 487, 13);
        }
        public static string Get28()
        {
            return StringCache[28] ?? Load(28, 500, 14);
        }
        public static string Get29()
        {
            return StringCache[29] ?? Load(29, 514, 5);
        }
        public static string Get30()
        {
            return StringCache[30] ?? Load(30, 519, 7);
        }
        public static string Get31()
        {
            return StringCache[31] ?? Load(31, 526, 6);
        }
        public static string Get32()
        {
            return StringCache[32] ?? Load(32, 532, 6);
        }
        public static string Get33()
        {
            return StringCache[33] ?? Load(33, 538, 4);
        }
        public static string Get34()
        {
            return StringCache[34] ?? Load(34, 542, 4);
        }
        public static string Get35()
        {
            return StringCache[35] ?? Load(35, 546, 4);
        }
        public static string Get36()
        {
            return StringCache[36] ?? Load(36, 550, 4);
        }
        public static string Get37()
        {
            return StringCache[37] ?? Load(37, 554, 13);
        }
        public static string Get38()
        {
            return StringCache[38] ?? Load(38, 567, 7);
        }
        public static string Get39()
        {
            return StringCache[39] ?? Load(39, 574, 8);
        }
        public static string Get40()
        {
            return StringCache[40] ?? Load(40, 582, 8);
        }
        public static string Get41()
        {
            return StringCache[41] ?? Load(41, 590, 17);
        }
        public static string Get42()
        {
            return StringCache[42] ?? Load(42, 607, 16);
        }
        public static string Get43()
        {
            return StringCache[43] ?? Load(43, 623, 26);
        }
        public static string Get44()
        {
            return StringCache[44] ?? Load(44, 649, 23);
        }
        public static string Get45()
        {
            return StringCache[45] ?? Load(45, 672, 42);
        }
        public static string Get46()
        {
            return StringCache[46] ?? Load(46, 714, 3);
        }
        public static string Get47()
        {
            return StringCache[47] ?? Load(47, 717, 3);
        }
        public static string Get48()
        {
            return StringCache[48] ?? Load(48, 720, 11);
        }
        public static string Get49()
        {
            return StringCache[49] ?? Load(49, 731, 13);
        }
        public static string Get50()
        {
            return StringCache[50] ?? Load(50, 744, 14);
        }
        public static string Get51()
        {
            return StringCache[51] ?? Load(51, 758, 3);
        }
        public static string Get52()
        {
            return StringCache[52] ?? Load(52, 761, 19);
        }
        public static string Get53()
        {
            return StringCache[53] ?? Load(53, 780, 12);
        }
        public static string Get54()
        {
            return StringCache[54] ?? Load(54, 792, 30);
        }
        public static string Get55()
        {
            return StringCache[55] ?? Load(55, 822, 3);
        }
        public static string Get56()
        {
            return StringCache[56] ?? Load(56, 825, 18);
        }
        public static string Get57()
        {
            return StringCache[57] ?? Load(57, 843, 2);
        }
        public static string Get58()
        {
            return StringCache[58] ?? Load(58, 845, 9);
        }
        public static string Get59()
        {
            return StringCache[59] ?? Load(59, 854, 18);
        }
        public static string Get60()
        {
            return StringCache[60] ?? Load(60, 872, 3);
        }
        public static string Get61()
        {
            return StringCache[61] ?? Load(61, 875, 16);
        }
        public static string Get62()
        {
            return StringCache[62] ?? Load(62, 891, 17);
        }
        public static string Get63()
        {
            return StringCache[63] ?? Load(63, 908, 10);
        }
        public static string Get64()
        {
            return StringCache[64] ?? Load(64, 918, 12);
        }
        public static string Get65()
        {
            return StringCache[65] ?? Load(65, 930, 12);
        }
        public static string Get66()
        {
            return StringCache[66] ?? Load(66, 942, 13);
        }
        public static string Get67()
        {
            return StringCache[67] ?? Load(67, 955, 4);
        }
        public static string Get68()
        {
            return StringCache[68] ?? Load(68, 959, 19);
        }
        public static string Get69()
        {
            return StringCache[69] ?? Load(69, 978, 16);
        }
        public static string Get70()
        {
            return StringCache[70] ?? Load(70, 994, 24);
        }
        public static string Get71()
        {
            return StringCache[71] ?? Load(71, 1018, 15);
        }
        public static string Get72()
        {
            return StringCache[72] ?? Load(72, 1033, 18);
        }
        public static string Get73()
        {
            return StringCache[73] ?? Load(73, 1051, 14);
        }
        public static string Get74()
        {
            return StringCache[74] ?? Load(74, 1065, 17);
        }
        public static string Get75()
        {
            return StringCache[75] ?? Load(75, 1082, 12);
        }
        public static string Get76()
        {
            return StringCache[76] ?? Load(76, 1094, 31);
        }
        public static string Get77()
        {
            return StringCache[77] ?? Load(77, 1125, 9);
        }
        public static string Get78()
        {
            return StringCache[78] ?? Load(78, 1134, 10);
        }
        public static string Get79()
        {
            return StringCache[79] ?? Load(79, 1144, 11);
        }
        public static string Get80()
        {
            return StringCache[80] ?? Load(80, 1155, 18);
        }
        public static string Get81()
        {
            return StringCache[81] ?? Load(81, 1173, 25);
        }
        public static string Get82()
        {
            return StringCache[82] ?? Load(82, 1198, 11);
        }
        public static string Get83()
        {
            return StringCache[83] ?? Load(83, 1209, 22);
        }
        public static string Get84()
        {
            return StringCache[84] ?? Load(84, 1231, 11);
        }
        public static string Get85()
        {
            return StringCache[85] ?? Load(85, 1242, 17);
        }
        public static string Get86()
        {
            return StringCache[86] ?? Load(86, 1259, 19);
        }
        public static string Get87()
        {
            return StringCache[87] ?? Load(87, 1278, 26);
        }
        public static string Get88()
        {
            return StringCache[88] ?? Load(88, 1304, 19);
        }
        public static string Get89()
        {
            return StringCache[89] ?? Load(89, 1323, 23);
        }
        public static string Get90()
        {
            return StringCache[90] ?? Load(90, 1346, 10);
        }
        public static string Get91()
        {
            return StringCache[91] ?? Load(91, 1356, 15);
        }
        public static string Get92()
        {
            return StringCache[92] ?? Load(92, 1371, 6);
        }
        public static string Get93()
        {
            return StringCache[93] ?? Load(93, 1377, 10);
        }
        public static string Get94()
        {
            return StringCache[94] ?? Load(94, 1387, 6);
        }
        public static string Get95()
        {
            return StringCache[95] ?? Load(95, 1393, 8);
        }
        public static string Get96()
        {
            return StringCache[96] ?? Load(96, 1401, 20);
        }
        public static string Get97()
        {
            return StringCache[97] ?? Load(97, 1421, 17);
        }
        public static string Get98()
        {
            return StringCache[98] ?? Load(98, 1438, 21);
        }
        public static string Get99()
        {
            return StringCache[99] ?? Load(99, 1459, 12);
        }
        public static string Get100()
        {
            return StringCache[100] ?? Load(100, 1471, 16);
        }
        public static string Get101()
        {
            return StringCache[101] ?? Load(101, 1487, 18);
        }
        public static string Get102()
        {
            return StringCache[102] ?? Load(102, 1505, 13);
        }
        public static string Get103()
        {
            return StringCache[103] ?? Load(103, 1518, 14);
        }
        public static string Get104()
        {
            return StringCache[104] ?? Load(104, 1532, 9);
        }
        public static string Get105()
        {
            return StringCache[105] ?? Load(105, 1541, 11);
        }
        public static string Get106()
        {
            return StringCache[106] ?? Load(106, 1552, 25);
        }
        public static string Get107()
        {
            return StringCache[107] ?? Load(107, 1577, 28);
        }
        public static string Get108()
        {
            return StringCache[108] ?? Load(108, 1605, 22);
        }
        public static string Get109()
        {
            return StringCache[109] ?? Load(109, 1627, 24);
        }
        public static string Get110()
        {
            return StringCache[110] ?? Load(110, 1651, 18);
        }
        public static string Get111()
        {
            return StringCache[111] ?? Load(111, 1669, 21);
        }
        public static string Get112()
        {
            return StringCache[112] ?? Load(112, 1690, 8);
        }
        public static string Get113()
        {
            return StringCache[113] ?? Load(113, 1698, 13);
        }
        public static string Get114()
        {
            return StringCache[114] ?? Load(114, 1711, 14);
        }
        public static string Get115()
        {
            return StringCache[115] ?? Load(115, 1725, 11);
        }
        public static string Get116()
        {
            return StringCache[116] ?? Load(116, 1736, 10);
        }
        public static string Get117()
        {
            // A single byte, which decodes to at most one character.
            return StringCache[117] ?? Load(117, 1746, 1);
        }
        public static string Get118()
        {
            return StringCache[118] ?? Load(118, 1747, 5);
        }
        public static string Get119()
        {
            return StringCache[119] ?? Load(119, 1752, 4);
        }
        public static string Get120()
        {
            return StringCache[120] ?? Load(120, 1756, 9);
        }
        public static string Get121()
        {
            return StringCache[121] ?? Load(121, 1765, 6);
        }
        public static string Get122()
        {
            return StringCache[122] ?? Load(122, 1771, 16);
        }
        public static string Get123()
        {
            return StringCache[123] ?? Load(123, 1787, 16);
        }
        public static string Get124()
        {
            return StringCache[124] ?? Load(124, 1803, 29);
        }
        public static string Get125()
        {
            return StringCache[125] ?? Load(125, 1832, 14);
        }
        public static string Get126()
        {
            return StringCache[126] ?? Load(126, 1846, 16);
        }
        public static string Get127()
        {
            return StringCache[127] ?? Load(127, 1862, 66);
        }
        public static string Get128()
        {
            return StringCache[128] ?? Load(128, 1928, 78);
        }
        public static string Get129()
        {
            return StringCache[129] ?? Load(129, 2006, 57);
        }
        public static string Get130()
        {
            return StringCache[130] ?? Load(130, 2063, 57);
        }
        public static string Get131()
        {
            return StringCache[131] ?? Load(131, 2120, 61);
        }
        public static string Get132()
        {
            return StringCache[132] ?? Load(132, 2181, 158);
        }
        public static string Get133()
        {
            return StringCache[133] ?? Load(133, 2339, 11);
        }
        public static string Get134()
        {
            return StringCache[134] ?? Load(134, 2350, 29);
        }
        public static string Get135()
        {
            return StringCache[135] ?? Load(135, 2379, 50);
        }
        public static string Get136()
        {
            return StringCache[136] ?? Load(136, 2429, 46);
        }
        public static string Get137()
        {
            return StringCache[137] ?? Load(137, 2475, 41);
        }
        public static string Get138()
        {
            return StringCache[138] ?? Load(138, 2516, 55);
        }
        public static string Get139()
        {
            return StringCache[139] ?? Load(139, 2571, 58);
        }
        public static string Get140()
        {
            return StringCache[140] ?? Load(140, 2629, 124);
        }
        public static string Get141()
        {
            return StringCache[141] ?? Load(141, 2753, 96);
        }
        public static string Get142()
        {
            return StringCache[142] ?? Load(142, 2849, 145);
        }
        public static string Get143()
        {
            return StringCache[143] ?? Load(143, 2994, 156);
        }
        public static string Get144()
        {
            return StringCache[144] ?? Load(144, 3150, 58);
        }
        public static string Get145()
        {
            return StringCache[145] ?? Load(145, 3208, 113);
        }
        public static string Get146()
        {
            return StringCache[146] ?? Load(146, 3321, 80);
        }
        public static string Get147()
        {
            return StringCache[147] ?? Load(147, 3401, 33);
        }
        public static string Get148()
        {
            return StringCache[148] ?? Load(148, 3434, 77);
        }
        public static string Get149()
        {
            return StringCache[149] ?? Load(149, 3511, 87);
        }
        public static string Get150()
        {
            return StringCache[150] ?? Load(150, 3598, 7);
        }
        public static string Get151()
        {
            return StringCache[151] ?? Load(151, 3605, 40);
        }
        public static string Get152()
        {
            return StringCache[152] ?? Load(152, 3645, 40);
        }
        public static string Get153()
        {
            // This is the last entry, ending at byte 3692 (3685 + 7); that end must not exceed the
            // length of StringBytes. An entry appended after it starts at 3692.
            return StringCache[153] ?? Load(153, 3685, 7);
        }
        /// <summary>
        /// Because this is a static constructor, the runtime runs it once, before the first access
        /// to any static member of the class. The field initializers have already filled
        /// StringBytes and created StringCache by then. That order is what lets Load and every Get
        /// method read decoded bytes without checking first. If this body throws, the type cannot
        /// be used, and every later access throws TypeInitializationException.
        /// </summary>
        static StringTable()
        {
            for (int index = 0; index < StringBytes.Length; index++)
            {
                // The mask for each position is the index XORed with 170, and only the low eight
                // bits survive the cast to byte, so positions repeat their key every 256 bytes.
                // For example, at index 300 the effective position key is 300 mod 256 = 44, and
                // the overall mask is 44 ^ 170 = 134. XOR with the same mask undoes itself, so
                // running this loop a second time would turn the bytes back into their stored
                // form.
                StringBytes[index] = (byte)(StringBytes[index] ^ index ^ 170);
            }
        }
    }
}

/*
 * Exposes 348 static accessors, String354 through String701, and each one returns the string for
 * its own index in CachedStrings. Each accessor reads its slot first and calls Decode only when
 * that slot holds null, passing the same index, a start value and a span. The start values form
 * one unbroken chain from 5626 up to 11166: each accessor's start plus its span equals the next
 * accessor's start. No accessor depends on another being called first, because each reads only its
 * own slot and its own constants.
 */
namespace App.Strings
{
    internal partial class StringTable
    {
        /// <summary>
        /// String354 heads this run and starts the chain at 5626 with a span of 15. The ?? operator
        /// returns CachedStrings[354] as it is whenever that slot is non-null, including when it
        /// holds an empty string, and only a null slot reaches Decode(354, 5626, 15).
        /// </summary>
        public static string String354()
            => CachedStrings[354] ?? Decode(354, 5626, 15);

        /// <summary>
        /// A worked link in the chain: String354 started at 5626 and spanned 15, so this start is
        /// 5626 + 15 = 5641. This accessor spans 18, which hands 5659 on to String356.
        /// </summary>
        public static string String355()
            => CachedStrings[355] ?? Decode(355, 5641, 18);

        public static string String356()
            => CachedStrings[356] ?? Decode(356, 5659, 15);

        public static string String357()
            => CachedStrings[357] ?? Decode(357, 5674, 18);

        /// <summary>
        /// The same index, 358, appears twice: once to read CachedStrings and once as the first
        /// argument to Decode. The method number, the array index and the Decode index match in
        /// every accessor here, so a copied line must have all three edited together.
        /// </summary>
        public static string String358()
            => CachedStrings[358] ?? Decode(358, 5692, 21);

        public static string String359()
            => CachedStrings[359] ?? Decode(359, 5713, 19);

        public static string String360()
            => CachedStrings[360] ?? Decode(360, 5732, 19);

        public static string String361()
            => CachedStrings[361] ?? Decode(361, 5751, 18);

        public static string String362()
            => CachedStrings[362] ?? Decode(362, 5769, 16);

        /// <summary>
        /// Spans differ from one accessor to the next, so starts cannot be found by multiplying the
        /// index. Here 5785 + 24 = 5809 is where String364 begins, and the next start is always
        /// found by adding.
        /// </summary>
        public static string String363()
            => CachedStrings[363] ?? Decode(363, 5785, 24);

        public static string String364()
            => CachedStrings[364] ?? Decode(364, 5809, 21);

        public static string String365()
            => CachedStrings[365] ?? Decode(365, 5830, 21);

        public static string String366()
            => CachedStrings[366] ?? Decode(366, 5851, 16);

        public static string String367()
            => CachedStrings[367] ?? Decode(367, 5867, 16);

        public static string String368()
            => CachedStrings[368] ?? Decode(368, 5883, 17);

        public static string String369()
            => CachedStrings[369] ?? Decode(369, 5900, 18);

        /// <summary>
        /// The span of 13 is the gap to the next start: 5918 + 13 = 5931, the value String371
        /// passes. If a span changed here, keeping the chain contiguous would mean shifting every
        /// later start by the same difference.
        /// </summary>
        public static string String370()
            => CachedStrings[370] ?? Decode(370, 5918, 13);

        public static string String371()
            => CachedStrings[371] ?? Decode(371, 5931, 15);

        public static string String372()
            => CachedStrings[372] ?? Decode(372, 5946, 17);

        public static string String373()
            => CachedStrings[373] ?? Decode(373, 5963, 16);

        /// <summary>
        /// A short entry with a span of 9: 5979 + 9 = 5988, which is exactly where String375
        /// begins. Short and long spans follow the same pattern of a cache read and then a fallback
        /// call.
        /// </summary>
        public static string String374()
            => CachedStrings[374] ?? Decode(374, 5979, 9);

        public static string String375()
            => CachedStrings[375] ?? Decode(375, 5988, 16);

        public static string String376()
            => CachedStrings[376] ?? Decode(376, 6004, 26);

        public static string String377()
            => CachedStrings[377] ?? Decode(377, 6030, 17);

        /// <summary>
        /// One of the longer spans at 30: 6047 + 30 = 6077, matching String379's start. Span size
        /// changes nothing about control flow, because Decode is still reached only when
        /// CachedStrings[378] is null.
        /// </summary>
        public static string String378()
            => CachedStrings[378] ?? Decode(378, 6047, 30);

        public static string String379()
            => CachedStrings[379] ?? Decode(379, 6077, 26);

        /// <summary>
        /// Another span of 30, from 6103 to 6133, where String381 picks up. Two spans of 30 sit
        /// only two accessors apart, showing that neighbouring lengths are unrelated.
        /// </summary>
        public static string String380()
            => CachedStrings[380] ?? Decode(380, 6103, 30);

        public static string String381()
            => CachedStrings[381] ?? Decode(381, 6133, 23);

        public static string String382()
            => CachedStrings[382] ?? Decode(382, 6156, 26);

        public static string String383()
            => CachedStrings[383] ?? Decode(383, 6182, 25);

        public static string String384()
            => CachedStrings[384] ?? Decode(384, 6207, 25);

        /// <summary>
        /// A null check on CachedStrings[385] decides the path. A non-null value is returned with
        /// no Decode call; otherwise Decode(385, 6232, 13) supplies the result, and the chain moves
        /// on to 6245 for String386.
        /// </summary>
        public static string String385()
            => CachedStrings[385] ?? Decode(385, 6232, 13);

        public static string String386()
            => CachedStrings[386] ?? Decode(386, 6245, 19);

        public static string String387()
            => CachedStrings[387] ?? Decode(387, 6264, 13);

        public static string String388()
            => CachedStrings[388] ?? Decode(388, 6277, 24);

        public static string String389()
            => CachedStrings[389] ?? Decode(389, 6301, 20);

        public static string String390()
            => CachedStrings[390] ?? Decode(390, 6321, 17);

        public static string String391()
            => CachedStrings[391] ?? Decode(391, 6338, 15);

        public static string String392()
            => CachedStrings[392] ?? Decode(392, 6353, 15);

        public static string String393()
            => CachedStrings[393] ?? Decode(393, 6368, 17);

        public static string String394()
            => CachedStrings[394] ?? Decode(394, 6385, 15);

        /// <summary>
        /// 6400 + 23 = 6423 is the start passed by String396, so this span ends exactly where the
        /// next begins. Round starts such as 6400 carry no special meaning in the code; they come
        /// from the running sum.
        /// </summary>
        public static string String395()
            => CachedStrings[395] ?? Decode(395, 6400, 23);

        public static string String396()
            => CachedStrings[396] ?? Decode(396, 6423, 13);

        public static string String397()
            => CachedStrings[397] ?? Decode(397, 6436, 14);

        public static string String398()
            => CachedStrings[398] ?? Decode(398, 6450, 15);

        public static string String399()
            => CachedStrings[399] ?? Decode(399, 6465, 18);

        /// <summary>
        /// Another round-looking start, 6483 + 24 = 6507, feeds String401. The sum alone fixes
        /// every start, so inserting a new accessor in the middle would need a new span and shifted
        /// starts for all that follow.
        /// </summary>
        public static string String400()
            => CachedStrings[400] ?? Decode(400, 6483, 24);

        public static string String401()
            => CachedStrings[401] ?? Decode(401, 6507, 18);

        public static string String402()
            => CachedStrings[402] ?? Decode(402, 6525, 14);

        public static string String403()
            => CachedStrings[403] ?? Decode(403, 6539, 16);

        public static string String404()
            => CachedStrings[404] ?? Decode(404, 6555, 17);

        public static string String405()
            => CachedStrings[405] ?? Decode(405, 6572, 18);

        public static string String406()
            => CachedStrings[406] ?? Decode(406, 6590, 16);

        public static string String407()
            => CachedStrings[407] ?? Decode(407, 6606, 9);

        public static string String408()
            => CachedStrings[408] ?? Decode(408, 6615, 15);

        /// <summary>
        /// With a span of only 6, this accessor covers 6630 to 6636, the start used by String410.
        /// Any value this short follows the same lookup-then-Decode rule as the rest.
        /// </summary>
        public static string String409()
            => CachedStrings[409] ?? Decode(409, 6630, 6);

        /// <summary>
        /// Span 22 from 6636 gives 6658, the start of String411. Spans here go from 9 to 22 and
        /// back to 9 across three accessors, with no pattern to predict them.
        /// </summary>
        public static string String410()
            => CachedStrings[410] ?? Decode(410, 6636, 22);

        public static string String411()
            => CachedStrings[411] ?? Decode(411, 6658, 9);

        public static string String412()
            => CachedStrings[412] ?? Decode(412, 6667, 20);

        public static string String413()
            => CachedStrings[413] ?? Decode(413, 6687, 20);

        public static string String414()
            => CachedStrings[414] ?? Decode(414, 6707, 15);

        public static string String415()
            => CachedStrings[415] ?? Decode(415, 6722, 19);

        public static string String416()
            => CachedStrings[416] ?? Decode(416, 6741, 24);

        public static string String417()
            => CachedStrings[417] ?? Decode(417, 6765, 9);

        public static string String418()
            => CachedStrings[418] ?? Decode(418, 6774, 14);

        public static string String419()
            => CachedStrings[419] ?? Decode(419, 6788, 23);

        /// <summary>
        /// The index 420 is used both as the array subscript and as Decode's first argument. If
        /// CachedStrings has fewer than 421 elements, the read throws IndexOutOfRangeException
        /// before the ?? is evaluated.
        /// </summary>
        public static string String420()
            => CachedStrings[420] ?? Decode(420, 6811, 12);

        public static string String421()
            => CachedStrings[421] ?? Decode(421, 6823, 13);

        public static string String422()
            => CachedStrings[422] ?? Decode(422, 6836, 13);

        public static string String423()
            => CachedStrings[423] ?? Decode(423, 6849, 13);

        public static string String424()
            => CachedStrings[424] ?? Decode(424, 6862, 17);

        public static string String425()
            => CachedStrings[425] ?? Decode(425, 6879, 21);

        public static string String426()
            => CachedStrings[426] ?? Decode(426, 6900, 14);

        public static string String427()
            => CachedStrings[427] ?? Decode(427, 6914, 12);

        public static string String428()
            => CachedStrings[428] ?? Decode(428, 6926, 15);

        public static string String429()
            => CachedStrings[429] ?? Decode(429, 6941, 15);

        /// <summary>
        /// A span of 11 from 6956 ends at 6967, the start of String431. The three-argument call
        /// keeps the same argument order throughout: index, start, then span.
        /// </summary>
        public static string String430()
            => CachedStrings[430] ?? Decode(430, 6956, 11);

        public static string String431()
            => CachedStrings[431] ?? Decode(431, 6967, 15);

        public static string String432()
            => CachedStrings[432] ?? Decode(432, 6982, 17);

        public static string String433()
            => CachedStrings[433] ?? Decode(433, 6999, 18);

        public static string String434()
            => CachedStrings[434] ?? Decode(434, 7017, 15);

        public static string String435()
            => CachedStrings[435] ?? Decode(435, 7032, 20);

        /// <summary>
        /// The shortest span in this run is 3: 7052 + 3 = 7055, which String437 takes as its start.
        /// Even a three-unit entry goes through the same cache check and Decode fallback.
        /// </summary>
        public static string String436()
            => CachedStrings[436] ?? Decode(436, 7052, 3);

        public static string String437()
            => CachedStrings[437] ?? Decode(437, 7055, 15);

        public static string String438()
            => CachedStrings[438] ?? Decode(438, 7070, 17);

        public static string String439()
            => CachedStrings[439] ?? Decode(439, 7087, 15);

        public static string String440()
            => CachedStrings[440] ?? Decode(440, 7102, 16);

        public static string String441()
            => CachedStrings[441] ?? Decode(441, 7118, 18);

        public static string String442()
            => CachedStrings[442] ?? Decode(442, 7136, 18);

        /// <summary>
        /// A span of 7, from 7154 to 7161, the start of String444. This and String436 and String409
        /// are the only spans here below 9.
        /// </summary>
        public static string String443()
            => CachedStrings[443] ?? Decode(443, 7154, 7);

        public static string String444()
            => CachedStrings[444] ?? Decode(444, 7161, 13);

        public static string String445()
            => CachedStrings[445] ?? Decode(445, 7174, 15);

        public static string String446()
            => CachedStrings[446] ?? Decode(446, 7189, 18);

        public static string String447()
            => CachedStrings[447] ?? Decode(447, 7207, 13);

        public static string String448()
            => CachedStrings[448] ?? Decode(448, 7220, 13);

        public static string String449()
            => CachedStrings[449] ?? Decode(449, 7233, 13);

        public static string String450()
            => CachedStrings[450] ?? Decode(450, 7246, 14);

        /// <summary>
        /// The longest span in this run is 31: 7260 + 31 = 7291, which String452 uses as its start.
        /// Spans in this file range from 3 up to this 31.
        /// </summary>
        public static string String451()
            => CachedStrings[451] ?? Decode(451, 7260, 31);

        public static string String452()
            => CachedStrings[452] ?? Decode(452, 7291, 13);

        public static string String453()
            => CachedStrings[453] ?? Decode(453, 7304, 18);

        public static string String454()
            => CachedStrings[454] ?? Decode(454, 7322, 12);

        /// <summary>
        /// Checking the chain from this point: 7334 + 21 = 7355, and String456 indeed starts at
        /// 7355. A mismatch anywhere would be visible by the same addition.
        /// </summary>
        public static string String455()
            => CachedStrings[455] ?? Decode(455, 7334, 21);

        public static string String456()
            => CachedStrings[456] ?? Decode(456, 7355, 13);

        public static string String457()
            => CachedStrings[457] ?? Decode(457, 7368, 15);

        public static string String458()
            => CachedStrings[458] ?? Decode(458, 7383, 12);

        public static string String459()
            => CachedStrings[459] ?? Decode(459, 7395, 17);

        public static string String460()
            => CachedStrings[460] ?? Decode(460, 7412, 13);

        public static string String461()
            => CachedStrings[461] ?? Decode(461, 7425, 13);

        public static string String462()
            => CachedStrings[462] ?? Decode(462, 7438, 15);

        public static string String463()
            => CachedStrings[463] ?? Decode(463, 7453, 13);

        public static string String464()
            => CachedStrings[464] ?? Decode(464, 7466, 17);

        public static string String465()
            => CachedStrings[465] ?? Decode(465, 7483, 14);

        /// <summary>
        /// Span 23 from 7497 reaches 7520, which is where String467 begins. The cached slot
        /// CachedStrings[466] is read before anything else, so a filled slot makes the start and
        /// span irrelevant for that call.
        /// </summary>
        public static string String466()
            => CachedStrings[466] ?? Decode(466, 7497, 23);

        public static string String467()
            => CachedStrings[467] ?? Decode(467, 7520, 12);

        public static string String468()
            => CachedStrings[468] ?? Decode(468, 7532, 15);

        public static string String469()
            => CachedStrings[469] ?? Decode(469, 7547, 21);

        public static string String470()
            => CachedStrings[470] ?? Decode(470, 7568, 19);

        public static string String471()
            => CachedStrings[471] ?? Decode(471, 7587, 9);

        public static string String472()
            => CachedStrings[472] ?? Decode(472, 7596, 16);

        public static string String473()
            => CachedStrings[473] ?? Decode(473, 7612, 14);

        public static string String474()
            => CachedStrings[474] ?? Decode(474, 7626, 15);

        /// <summary>
        /// A span of 28 from 7641 gives 7669, the start of String476. Long spans like this and the
        /// 30s sit between many entries of 12 to 17.
        /// </summary>
        public static string String475()
            => CachedStrings[475] ?? Decode(475, 7641, 28);

        public static string String476()
            => CachedStrings[476] ?? Decode(476, 7669, 13);

        public static string String477()
            => CachedStrings[477] ?? Decode(477, 7682, 17);

        public static string String478()
            => CachedStrings[478] ?? Decode(478, 7699, 15);

        public static string String479()
            => CachedStrings[479] ?? Decode(479, 7714, 15);

        /// <summary>
        /// This is the third span of 15 in a row (String478 to String480): 7729 + 15 = 7744, where
        /// String481 starts. Equal spans do not mean shared data; each accessor still has its own
        /// index and start.
        /// </summary>
        public static string String480()
            => CachedStrings[480] ?? Decode(480, 7729, 15);

        public static string String481()
            => CachedStrings[481] ?? Decode(481, 7744, 17);

        public static string String482()
            => CachedStrings[482] ?? Decode(482, 7761, 16);

        public static string String483()
            => CachedStrings[483] ?? Decode(483, 7777, 16);

        public static string String484()
            => CachedStrings[484] ?? Decode(484, 7793, 17);

        public static string String485()
            => CachedStrings[485] ?? Decode(485, 7810, 13);

        public static string String486()
            => CachedStrings[486] ?? Decode(486, 7823, 12);

        public static string String487()
            => CachedStrings[487] ?? Decode(487, 7835, 13);

        /// <summary>
        /// Span 11 from 7848 hands 7859 to String489. The returned reference is whichever one ??
        /// produced: the cached element, or Decode's result if the element was null.
        /// </summary>
        public static string String488()
            => CachedStrings[488] ?? Decode(488, 7848, 11);

        public static string String489()
            => CachedStrings[489] ?? Decode(489, 7859, 12);

        public static string String490()
            => CachedStrings[490] ?? Decode(490, 7871, 16);

        public static string String491()
            => CachedStrings[491] ?? Decode(491, 7887, 13);

        public static string String492()
            => CachedStrings[492] ?? Decode(492, 7900, 11);

        public static string String493()
            => CachedStrings[493] ?? Decode(493, 7911, 17);

        public static string String494()
            => CachedStrings[494] ?? Decode(494, 7928, 15);

        /// <summary>
        /// A span of 30 from 7943 ends at 7973, the start of String496. The chain stays unbroken
        /// across long entries as well as short ones.
        /// </summary>
        public static string String495()
            => CachedStrings[495] ?? Decode(495, 7943, 30);

        public static string String496()
            => CachedStrings[496] ?? Decode(496, 7973, 13);

        public static string String497()
            => CachedStrings[497] ?? Decode(497, 7986, 16);

        public static string String498()
            => CachedStrings[498] ?? Decode(498, 8002, 13);

        /// <summary>
        /// 8015 + 12 = 8027 goes to String500. Index 499 in the subscript and in the call must stay
        /// equal, or this accessor would read one slot but pass another index to Decode.
        /// </summary>
        public static string String499()
            => CachedStrings[499] ?? Decode(499, 8015, 12);

        public static string String500()
            => CachedStrings[500] ?? Decode(500, 8027, 14);

        /// <summary>
        /// String501 through String504 all use a span of 13, stepping 8041, 8054, 8067, 8080 and
        /// then 8093 for String505. Each is still looked up and decoded separately.
        /// </summary>
        public static string String501()
            => CachedStrings[501] ?? Decode(501, 8041, 13);

        public static string String502()
            => CachedStrings[502] ?? Decode(502, 8054, 13);

        public static string String503()
            => CachedStrings[503] ?? Decode(503, 8067, 13);

        public static string String504()
            => CachedStrings[504] ?? Decode(504, 8080, 13);

        public static string String505()
            => CachedStrings[505] ?? Decode(505, 8093, 15);

        /// <summary>
        /// A span of 26 from 8108 gives 8134 for String507. Whether Decode fills CachedStrings[506]
        /// is settled in Decode, not here; this accessor only reads the slot.
        /// </summary>
        public static string String506()
            => CachedStrings[506] ?? Decode(506, 8108, 26);

        public static string String507()
            => CachedStrings[507] ?? Decode(507, 8134, 16);

        public static string String508()
            => CachedStrings[508] ?? Decode(508, 8150, 12);

        public static string String509()
            => CachedStrings[509] ?? Decode(509, 8162, 19);

        public static string String510()
            => CachedStrings[510] ?? Decode(510, 8181, 15);

        public static string String511()
            => CachedStrings[511] ?? Decode(511, 8196, 13);

        public static string String512()
            => CachedStrings[512] ?? Decode(512, 8209, 19);

        public static string String513()
            => CachedStrings[513] ?? Decode(513, 8228, 13);

        public static string String514()
            => CachedStrings[514] ?? Decode(514, 8241, 17);

        public static string String515()
            => CachedStrings[515] ?? Decode(515, 8258, 13);

        public static string String516()
            => CachedStrings[516] ?? Decode(516, 8271, 13);

        public static string String517()
            => CachedStrings[517] ?? Decode(517, 8284, 13);

        public static string String518()
            => CachedStrings[518] ?? Decode(518, 8297, 14);

        /// <summary>
        /// Span 10 from 8311 hands 8321 on to String520. Spans of 10 and 11 mark the shorter end of
        /// the common range in this part of the file.
        /// </summary>
        public static string String519()
            => CachedStrings[519] ?? Decode(519, 8311, 10);

        public static string String520()
            => CachedStrings[520] ?? Decode(520, 8321, 20);

        public static string String521()
            => CachedStrings[521] ?? Decode(521, 8341, 11);

        /// <summary>
        /// A span of 25 from 8352 reaches 8377, the start of String523. The ?? fallback runs on
        /// each call where CachedStrings[522] is still null at the time of the read.
        /// </summary>
        public static string String522()
            => CachedStrings[522] ?? Decode(522, 8352, 25);

        public static string String523()
            => CachedStrings[523] ?? Decode(523, 8377, 13);

        public static string String524()
            => CachedStrings[524] ?? Decode(524, 8390, 19);

        public static string String525()
            => CachedStrings[525] ?? Decode(525, 8409, 9);

        public static string String526()
            => CachedStrings[526] ?? Decode(526, 8418, 11);

        public static string String527()
            => CachedStrings[527] ?? Decode(527, 8429, 14);

        public static string String528()
            => CachedStrings[528] ?? Decode(528, 8443, 20);

        public static string String529()
            => CachedStrings[529] ?? Decode(529, 8463, 12);

        /// <summary>
        /// 8475 + 23 = 8498 is String531's start. Because each accessor is a single expression with
        /// no branching beyond ??, a null slot is the only path into Decode.
        /// </summary>
        public static string String530()
            => CachedStrings[530] ?? Decode(530, 8475, 23);

        public static string String531()
            => CachedStrings[531] ?? Decode(531, 8498, 9);

        public static string String532()
            => CachedStrings[532] ?? Decode(532, 8507, 13);

        public static string String533()
            => CachedStrings[533] ?? Decode(533, 8520, 17);

        public static string String534()
            => CachedStrings[534] ?? Decode(534, 8537, 16);

        public static string String535()
            => CachedStrings[535] ?? Decode(535, 8553, 15);

        public static string String536()
            => CachedStrings[536] ?? Decode(536, 8568, 15);

        public static string String537()
            => CachedStrings[537] ?? Decode(537, 8583, 17);

        public static string String538()
            => CachedStrings[538] ?? Decode(538, 8600, 15);

        /// <summary>
        /// A span of 20 from 8615 gives 8635 for String540. Accessors differ only in their
        /// constants, so a maintainer can check this line by comparing its start with the previous
        /// accessor's start plus span.
        /// </summary>
        public static string String539()
            => CachedStrings[539] ?? Decode(539, 8615, 20);

        public static string String540()
            => CachedStrings[540] ?? Decode(540, 8635, 11);

        public static string String541()
            => CachedStrings[541] ?? Decode(541, 8646, 16);

        public static string String542()
            => CachedStrings[542] ?? Decode(542, 8662, 11);

        public static string String543()
            => CachedStrings[543] ?? Decode(543, 8673, 17);

        public static string String544()
            => CachedStrings[544] ?? Decode(544, 8690, 12);

        public static string String545()
            => CachedStrings[545] ?? Decode(545, 8702, 14);

        public static string String546()
            => CachedStrings[546] ?? Decode(546, 8716, 15);

        public static string String547()
            => CachedStrings[547] ?? Decode(547, 8731, 14);

        public static string String548()
            => CachedStrings[548] ?? Decode(548, 8745, 17);

        public static string String549()
            => CachedStrings[549] ?? Decode(549, 8762, 18);

        /// <summary>
        /// The span of 23 from 8780 ends at 8803, where String551 begins. The chain has no gaps or
        /// overlaps across the whole run.
        /// </summary>
        public static string String550()
            => CachedStrings[550] ?? Decode(550, 8780, 23);

        public static string String551()
            => CachedStrings[551] ?? Decode(551, 8803, 13);

        public static string String552()
            => CachedStrings[552] ?? Decode(552, 8816, 20);

        public static string String553()
            => CachedStrings[553] ?? Decode(553, 8836, 15);

        public static string String554()
            => CachedStrings[554] ?? Decode(554, 8851, 11);

        public static string String555()
            => CachedStrings[555] ?? Decode(555, 8862, 14);

        public static string String556()
            => CachedStrings[556] ?? Decode(556, 8876, 15);

        public static string String557()
            => CachedStrings[557] ?? Decode(557, 8891, 16);

        public static string String558()
            => CachedStrings[558] ?? Decode(558, 8907, 14);

        public static string String559()
            => CachedStrings[559] ?? Decode(559, 8921, 16);

        /// <summary>
        /// String560 takes the 9 units from 8937 to 8946, and String561 starts there. Two spans of
        /// 9 occur within a few lines here, and both keep the chain exact.
        /// </summary>
        public static string String560()
            => CachedStrings[560] ?? Decode(560, 8937, 9);

        public static string String561()
            => CachedStrings[561] ?? Decode(561, 8946, 18);

        public static string String562()
            => CachedStrings[562] ?? Decode(562, 8964, 12);

        public static string String563()
            => CachedStrings[563] ?? Decode(563, 8976, 20);

        public static string String564()
            => CachedStrings[564] ?? Decode(564, 8996, 12);

        public static string String565()
            => CachedStrings[565] ?? Decode(565, 9008, 11);

        public static string String566()
            => CachedStrings[566] ?? Decode(566, 9019, 10);

        public static string String567()
            => CachedStrings[567] ?? Decode(567, 9029, 11);

        public static string String568()
            => CachedStrings[568] ?? Decode(568, 9040, 9);

        public static string String569()
            => CachedStrings[569] ?? Decode(569, 9049, 18);

        /// <summary>
        /// A span of 25 from 9067 reaches 9092, the start of String571. The index 570 keeps the
        /// subscript, the method name and the Decode argument in step.
        /// </summary>
        public static string String570()
            => CachedStrings[570] ?? Decode(570, 9067, 25);

        public static string String571()
            => CachedStrings[571] ?? Decode(571, 9092, 12);

        public static string String572()
            => CachedStrings[572] ?? Decode(572, 9104, 19);

        public static string String573()
            => CachedStrings[573] ?? Decode(573, 9123, 13);

        public static string String574()
            => CachedStrings[574] ?? Decode(574, 9136, 14);

        public static string String575()
            => CachedStrings[575] ?? Decode(575, 9150, 11);

        public static string String576()
            => CachedStrings[576] ?? Decode(576, 9161, 18);

        public static string String577()
            => CachedStrings[577] ?? Decode(577, 9179, 9);

        /// <summary>
        /// A span of 24 from 9188 gives 9212 for String579. Between String576 and String580 the
        /// spans go 18, 9, 24, 10 and 21, so each start has to be read from the line that comes
        /// before it.
        /// </summary>
        public static string String578()
            => CachedStrings[578] ?? Decode(578, 9188, 24);

        public static string String579()
            => CachedStrings[579] ?? Decode(579, 9212, 10);

        public static string String580()
            => CachedStrings[580] ?? Decode(580, 9222, 21);

        public static string String581()
            => CachedStrings[581] ?? Decode(581, 9243, 11);

        public static string String582()
            => CachedStrings[582] ?? Decode(582, 9254, 12);

        public static string String583()
            => CachedStrings[583] ?? Decode(583, 9266, 22);

        public static string String584()
            => CachedStrings[584] ?? Decode(584, 9288, 12);

        /// <summary>
        /// 9300 + 22 = 9322 hands off to String586. A non-null CachedStrings[585] short-circuits
        /// the expression, so Decode's three arguments are not evaluated on that path.
        /// </summary>
        public static string String585()
            => CachedStrings[585] ?? Decode(585, 9300, 22);

        public static string String586()
            => CachedStrings[586] ?? Decode(586, 9322, 9);

        public static string String587()
            => CachedStrings[587] ?? Decode(587, 9331, 13);

        public static string String588()
            => CachedStrings[588] ?? Decode(588, 9344, 21);

        public static string String589()
            => CachedStrings[589] ?? Decode(589, 9365, 13);

        public static string String590()
            => CachedStrings[590] ?? Decode(590, 9378, 16);

        public static string String591()
            => CachedStrings[591] ?? Decode(591, 9394, 11);

        public static string String592()
            => CachedStrings[592] ?? Decode(592, 9405, 23);

        public static string String593()
            => CachedStrings[593] ?? Decode(593, 9428, 16);

        public static string String594()
            => CachedStrings[594] ?? Decode(594, 9444, 14);

        public static string String595()
            => CachedStrings[595] ?? Decode(595, 9458, 10);

        /// <summary>
        /// A span of 25 from 9468 ends at 9493 for String597. Starts have passed 9000 well inside
        /// the int range, so the running sum poses no overflow concern at these sizes.
        /// </summary>
        public static string String596()
            => CachedStrings[596] ?? Decode(596, 9468, 25);

        public static string String597()
            => CachedStrings[597] ?? Decode(597, 9493, 17);

        public static string String598()
            => CachedStrings[598] ?? Decode(598, 9510, 23);

        public static string String599()
            => CachedStrings[599] ?? Decode(599, 9533, 10);

        public static string String600()
            => CachedStrings[600] ?? Decode(600, 9543, 11);

        public static string String601()
            => CachedStrings[601] ?? Decode(601, 9554, 13);

        public static string String602()
            => CachedStrings[602] ?? Decode(602, 9567, 13);

        public static string String603()
            => CachedStrings[603] ?? Decode(603, 9580, 12);

        /// <summary>
        /// A span of 22 from 9592 gives 9614, the start of String605. This slot,
        /// CachedStrings[604], is read and not written here.
        /// </summary>
        public static string String604()
            => CachedStrings[604] ?? Decode(604, 9592, 22);

        public static string String605()
            => CachedStrings[605] ?? Decode(605, 9614, 9);

        public static string String606()
            => CachedStrings[606] ?? Decode(606, 9623, 14);

        public static string String607()
            => CachedStrings[607] ?? Decode(607, 9637, 13);

        public static string String608()
            => CachedStrings[608] ?? Decode(608, 9650, 9);

        public static string String609()
            => CachedStrings[609] ?? Decode(609, 9659, 16);

        public static string String610()
            => CachedStrings[610] ?? Decode(610, 9675, 15);

        public static string String611()
            => CachedStrings[611] ?? Decode(611, 9690, 13);

        public static string String612()
            => CachedStrings[612] ?? Decode(612, 9703, 19);

        public static string String613()
            => CachedStrings[613] ?? Decode(613, 9722, 12);

        public static string String614()
            => CachedStrings[614] ?? Decode(614, 9734, 23);

        public static string String615()
            => CachedStrings[615] ?? Decode(615, 9757, 13);

        public static string String616()
            => CachedStrings[616] ?? Decode(616, 9770, 19);

        public static string String617()
            => CachedStrings[617] ?? Decode(617, 9789, 17);

        /// <summary>
        /// A span of 26 from 9806 lands on 9832, where String619 starts. The pattern of a cache
        /// read first and Decode second is identical in every accessor shown.
        /// </summary>
        public static string String618()
            => CachedStrings[618] ?? Decode(618, 9806, 26);

        public static string String619()
            => CachedStrings[619] ?? Decode(619, 9832, 11);

        public static string String620()
            => CachedStrings[620] ?? Decode(620, 9843, 12);

        public static string String621()
            => CachedStrings[621] ?? Decode(621, 9855, 10);

        public static string String622()
            => CachedStrings[622] ?? Decode(622, 9865, 24);

        public static string String623()
            => CachedStrings[623] ?? Decode(623, 9889, 14);

        public static string String624()
            => CachedStrings[624] ?? Decode(624, 9903, 12);

        public static string String625()
            => CachedStrings[625] ?? Decode(625, 9915, 18);

        public static string String626()
            => CachedStrings[626] ?? Decode(626, 9933, 26);

        public static string String627()
            => CachedStrings[627] ?? Decode(627, 9959, 9);

        public static string String628()
            => CachedStrings[628] ?? Decode(628, 9968, 13);

        public static string String629()
            => CachedStrings[629] ?? Decode(629, 9981, 12);

        /// <summary>
        /// The chain crosses into five-digit starts here: 9993 + 21 = 10014, the value String631
        /// passes. Nothing in the expression depends on the number of digits.
        /// </summary>
        public static string String630()
            => CachedStrings[630] ?? Decode(630, 9993, 21);

        public static string String631()
            => CachedStrings[631] ?? Decode(631, 10014, 12);

        public static string String632()
            => CachedStrings[632] ?? Decode(632, 10026, 16);

        public static string String633()
            => CachedStrings[633] ?? Decode(633, 10042, 21);

        public static string String634()
            => CachedStrings[634] ?? Decode(634, 10063, 12);

        public static string String635()
            => CachedStrings[635] ?? Decode(635, 10075, 9);

        public static string String636()
            => CachedStrings[636] ?? Decode(636, 10084, 12);

        public static string String637()
            => CachedStrings[637] ?? Decode(637, 10096, 17);

        /// <summary>
        /// A span of 29 from 10113 reaches 10142 for String639. This is one of the longest entries
        /// in the run, second only to String451's 31.
        /// </summary>
        public static string String638()
            => CachedStrings[638] ?? Decode(638, 10113, 29);

        public static string String639()
            => CachedStrings[639] ?? Decode(639, 10142, 16);

        public static string String640()
            => CachedStrings[640] ?? Decode(640, 10158, 9);

        public static string String641()
            => CachedStrings[641] ?? Decode(641, 10167, 15);

        public static string String642()
            => CachedStrings[642] ?? Decode(642, 10182, 14);

        public static string String643()
            => CachedStrings[643] ?? Decode(643, 10196, 11);

        public static string String644()
            => CachedStrings[644] ?? Decode(644, 10207, 14);

        public static string String645()
            => CachedStrings[645] ?? Decode(645, 10221, 9);

        public static string String646()
            => CachedStrings[646] ?? Decode(646, 10230, 16);

        public static string String647()
            => CachedStrings[647] ?? Decode(647, 10246, 16);

        /// <summary>
        /// A span of 26 from 10262 ends at 10288, the start of String649. As elsewhere, only a null
        /// CachedStrings[648] sends control into Decode.
        /// </summary>
        public static string String648()
            => CachedStrings[648] ?? Decode(648, 10262, 26);

        public static string String649()
            => CachedStrings[649] ?? Decode(649, 10288, 11);

        public static string String650()
            => CachedStrings[650] ?? Decode(650, 10299, 23);

        public static string String651()
            => CachedStrings[651] ?? Decode(651, 10322, 15);

        public static string String652()
            => CachedStrings[652] ?? Decode(652, 10337, 25);

        public static string String653()
            => CachedStrings[653] ?? Decode(653, 10362, 14);

        public static string String654()
            => CachedStrings[654] ?? Decode(654, 10376, 19);

        public static string String655()
            => CachedStrings[655] ?? Decode(655, 10395, 11);

        public static string String656()
            => CachedStrings[656] ?? Decode(656, 10406, 14);

        public static string String657()
            => CachedStrings[657] ?? Decode(657, 10420, 12);

        public static string String658()
            => CachedStrings[658] ?? Decode(658, 10432, 16);

        public static string String659()
            => CachedStrings[659] ?? Decode(659, 10448, 24);

        public static string String660()
            => CachedStrings[660] ?? Decode(660, 10472, 17);

        public static string String661()
            => CachedStrings[661] ?? Decode(661, 10489, 12);

        public static string String662()
            => CachedStrings[662] ?? Decode(662, 10501, 10);

        public static string String663()
            => CachedStrings[663] ?? Decode(663, 10511, 13);

        public static string String664()
            => CachedStrings[664] ?? Decode(664, 10524, 11);

        public static string String665()
            => CachedStrings[665] ?? Decode(665, 10535, 13);

        public static string String666()
            => CachedStrings[666] ?? Decode(666, 10548, 14);

        public static string String667()
            => CachedStrings[667] ?? Decode(667, 10562, 11);

        public static string String668()
            => CachedStrings[668] ?? Decode(668, 10573, 20);

        public static string String669()
            => CachedStrings[669] ?? Decode(669, 10593, 16);

        public static string String670()
            => CachedStrings[670] ?? Decode(670, 10609, 11);

        public static string String671()
            => CachedStrings[671] ?? Decode(671, 10620, 15);

        /// <summary>
        /// String672 and String673 each span 9, covering 10635 to 10644 and then 10644 to 10653.
        /// Equal spans still come with distinct indices and starts.
        /// </summary>
        public static string String672()
            => CachedStrings[672] ?? Decode(672, 10635, 9);

        public static string String673()
            => CachedStrings[673] ?? Decode(673, 10644, 9);

        public static string String674()
            => CachedStrings[674] ?? Decode(674, 10653, 19);

        public static string String675()
            => CachedStrings[675] ?? Decode(675, 10672, 12);

        /// <summary>
        /// A span of 29 from 10684 gives 10713 for String677. This matches String638 as the
        /// second-longest span in the file.
        /// </summary>
        public static string String676()
            => CachedStrings[676] ?? Decode(676, 10684, 29);

        public static string String677()
            => CachedStrings[677] ?? Decode(677, 10713, 13);

        public static string String678()
            => CachedStrings[678] ?? Decode(678, 10726, 14);

        public static string String679()
            => CachedStrings[679] ?? Decode(679, 10740, 19);

        public static string String680()
            => CachedStrings[680] ?? Decode(680, 10759, 10);

        public static string String681()
            => CachedStrings[681] ?? Decode(681, 10769, 10);

        public static string String682()
            => CachedStrings[682] ?? Decode(682, 10779, 9);

        public static string String683()
            => CachedStrings[683] ?? Decode(683, 10788, 13);

        public static string String684()
            => CachedStrings[684] ?? Decode(684, 10801, 18);

        /// <summary>
        /// A span of 28 from 10819 reaches 10847, the start of String686. Long and short entries
        /// are interleaved here with no grouping by size.
        /// </summary>
        public static string String685()
            => CachedStrings[685] ?? Decode(685, 10819, 28);

        public static string String686()
            => CachedStrings[686] ?? Decode(686, 10847, 21);

        public static string String687()
            => CachedStrings[687] ?? Decode(687, 10868, 16);

        /// <summary>
        /// String688 and String689 each span 25: 10884 to 10909, then 10909 to 10934, where
        /// String690 begins its own span of 26.
        /// </summary>
        public static string String688()
            => CachedStrings[688] ?? Decode(688, 10884, 25);

        public static string String689()
            => CachedStrings[689] ?? Decode(689, 10909, 25);

        public static string String690()
            => CachedStrings[690] ?? Decode(690, 10934, 26);

        public static string String691()
            => CachedStrings[691] ?? Decode(691, 10960, 13);

        public static string String692()
            => CachedStrings[692] ?? Decode(692, 10973, 21);

        public static string String693()
            => CachedStrings[693] ?? Decode(693, 10994, 12);

        public static string String694()
            => CachedStrings[694] ?? Decode(694, 11006, 18);

        /// <summary>
        /// A span of 26 from 11024 ends at 11050 for String696. The index 695 must match
        /// CachedStrings' subscript and Decode's first argument, as it does on every other line.
        /// </summary>
        public static string String695()
            => CachedStrings[695] ?? Decode(695, 11024, 26);

        public static string String696()
            => CachedStrings[696] ?? Decode(696, 11050, 16);

        public static string String697()
            => CachedStrings[697] ?? Decode(697, 11066, 22);

        public static string String698()
            => CachedStrings[698] ?? Decode(698, 11088, 16);

        public static string String699()
            => CachedStrings[699] ?? Decode(699, 11104, 18);

        public static string String700()
            => CachedStrings[700] ?? Decode(700, 11122, 19);

        /// <summary>
        /// String701 closes the run: 11141 + 25 = 11166 ends the chain, and no accessor here starts
        /// at 11166. As in the rest, a non-null CachedStrings[701] is returned directly, and only a
        /// null one calls Decode(701, 11141, 25).
        /// </summary>
        public static string String701()
            => CachedStrings[701] ?? Decode(701, 11141, 25);
    }
}

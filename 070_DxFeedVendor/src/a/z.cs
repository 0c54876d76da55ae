/*
 * Numbered static string getters on the partial class z, for indices 5156 to 5229. Each getter
 * returns the entry of ae at its own index when that entry is not null. Otherwise it returns what
 * af yields for three integers: the same index, a second argument and a third argument. For each
 * getter, the second argument is the previous getter's second argument plus its third. The second
 * arguments therefore run without gaps from 122810 up to 123932, and the last call reaches 123992.
 */
namespace a
{
    internal partial class z
    {
        /// <summary>
        /// First getter of this run: 122810 plus its third argument 10 gives 122820, which
        /// GetString5157 passes as its second argument.
        /// </summary>
        public static string GetString5156()
        {
            // The ?? operator calls af only when ae[5156] is null; any non-null entry is returned
            // without calling af.
            return ae[5156] ?? af(5156, 122810, 10);
        }
        
        public static string GetString5157()
        {
            return ae[5157] ?? af(5157, 122820, 20);
        }
        
        /// <summary>
        /// Three getters in a row take 33 as their third argument: 122840 + 33 = 122873, then
        /// 122906, then 122939 for GetString5161.
        /// </summary>
        public static string GetString5158()
        {
            return ae[5158] ?? af(5158, 122840, 33);
        }
        
        public static string GetString5159()
        {
            return ae[5159] ?? af(5159, 122873, 33);
        }
        
        public static string GetString5160()
        {
            return ae[5160] ?? af(5160, 122906, 33);
        }
        
        public static string GetString5161()
        {
            return ae[5161] ?? af(5161, 122939, 22);
        }
        
        /// <summary>
        /// 122961 + 12 = 122973, which GetString5163 passes as its second argument.
        /// </summary>
        public static string GetString5162()
        {
            return ae[5162] ?? af(5162, 122961, 12);
        }
        
        public static string GetString5163()
        {
            return ae[5163] ?? af(5163, 122973, 22);
        }
        
        public static string GetString5164()
        {
            return ae[5164] ?? af(5164, 122995, 14);
        }
        
        /// <summary>
        /// Third arguments 17, 18 and 19 on three getters in a row give second arguments 123009,
        /// 123026 and 123044, and then 123063 for GetString5168.
        /// </summary>
        public static string GetString5165()
        {
            return ae[5165] ?? af(5165, 123009, 17);
        }
        
        public static string GetString5166()
        {
            return ae[5166] ?? af(5166, 123026, 18);
        }
        
        public static string GetString5167()
        {
            return ae[5167] ?? af(5167, 123044, 19);
        }
        
        public static string GetString5168()
        {
            return ae[5168] ?? af(5168, 123063, 14);
        }
        
        /// <summary>
        /// The third argument 36 moves the next second argument from 123077 to 123113, where the
        /// run of 9s begins.
        /// </summary>
        public static string GetString5169()
        {
            return ae[5169] ?? af(5169, 123077, 36);
        }
        
        /// <summary>
        /// GetString5170 through GetString5178 each add 9: 123113, 123122 and so on up to 123185,
        /// so GetString5179 gets 123194.
        /// </summary>
        public static string GetString5170()
        {
            return ae[5170] ?? af(5170, 123113, 9);
        }
        
        public static string GetString5171()
        {
            return ae[5171] ?? af(5171, 123122, 9);
        }
        
        public static string GetString5172()
        {
            return ae[5172] ?? af(5172, 123131, 9);
        }
        
        public static string GetString5173()
        {
            return ae[5173] ?? af(5173, 123140, 9);
        }
        
        public static string GetString5174()
        {
            return ae[5174] ?? af(5174, 123149, 9);
        }
        
        public static string GetString5175()
        {
            return ae[5175] ?? af(5175, 123158, 9);
        }
        
        public static string GetString5176()
        {
            return ae[5176] ?? af(5176, 123167, 9);
        }
        
        public static string GetString5177()
        {
            return ae[5177] ?? af(5177, 123176, 9);
        }
        
        public static string GetString5178()
        {
            return ae[5178] ?? af(5178, 123185, 9);
        }
        
        /// <summary>
        /// From here to GetString5217 the third argument is 8, except at 5188, 5192, 5195, 5198 and
        /// 5215, where it is 9; each 9 shifts all later second arguments by one extra.
        /// </summary>
        public static string GetString5179()
        {
            return ae[5179] ?? af(5179, 123194, 8);
        }
        
        public static string GetString5180()
        {
            return ae[5180] ?? af(5180, 123202, 8);
        }
        
        public static string GetString5181()
        {
            return ae[5181] ?? af(5181, 123210, 8);
        }
        
        public static string GetString5182()
        {
            return ae[5182] ?? af(5182, 123218, 8);
        }
        
        public static string GetString5183()
        {
            return ae[5183] ?? af(5183, 123226, 8);
        }
        
        public static string GetString5184()
        {
            return ae[5184] ?? af(5184, 123234, 8);
        }
        
        public static string GetString5185()
        {
            return ae[5185] ?? af(5185, 123242, 8);
        }
        
        public static string GetString5186()
        {
            return ae[5186] ?? af(5186, 123250, 8);
        }
        
        /// <summary>
        /// GetString5179 to GetString5187 take 8 each: 123194 + 9 × 8 = 123266, the second argument
        /// of GetString5188.
        /// </summary>
        public static string GetString5187()
        {
            return ae[5187] ?? af(5187, 123258, 8);
        }
        
        /// <summary>
        /// 123266 + 9 = 123275, the second argument of GetString5189, one more than a step of 8
        /// would give.
        /// </summary>
        public static string GetString5188()
        {
            return ae[5188] ?? af(5188, 123266, 9);
        }
        
        public static string GetString5189()
        {
            return ae[5189] ?? af(5189, 123275, 8);
        }
        
        public static string GetString5190()
        {
            return ae[5190] ?? af(5190, 123283, 8);
        }
        
        public static string GetString5191()
        {
            return ae[5191] ?? af(5191, 123291, 8);
        }
        
        /// <summary>
        /// 123299 + 9 = 123308 for GetString5193.
        /// </summary>
        public static string GetString5192()
        {
            return ae[5192] ?? af(5192, 123299, 9);
        }
        
        public static string GetString5193()
        {
            return ae[5193] ?? af(5193, 123308, 8);
        }
        
        public static string GetString5194()
        {
            return ae[5194] ?? af(5194, 123316, 8);
        }
        
        /// <summary>
        /// 123324 + 9 = 123333 for GetString5196.
        /// </summary>
        public static string GetString5195()
        {
            return ae[5195] ?? af(5195, 123324, 9);
        }
        
        public static string GetString5196()
        {
            return ae[5196] ?? af(5196, 123333, 8);
        }
        
        public static string GetString5197()
        {
            return ae[5197] ?? af(5197, 123341, 8);
        }
        
        public static string GetString5198()
        {
            return ae[5198] ?? af(5198, 123349, 9);
        }
        
        public static string GetString5199()
        {
            return ae[5199] ?? af(5199, 123358, 8);
        }
        
        /// <summary>
        /// GetString5200 through GetString5214 all step by 8, so 123366 + 14 × 8 = 123478, the
        /// second argument of GetString5214.
        /// </summary>
        public static string GetString5200()
        {
            return ae[5200] ?? af(5200, 123366, 8);
        }
        
        public static string GetString5201()
        {
            return ae[5201] ?? af(5201, 123374, 8);
        }
        
        public static string GetString5202()
        {
            return ae[5202] ?? af(5202, 123382, 8);
        }
        
        public static string GetString5203()
        {
            return ae[5203] ?? af(5203, 123390, 8);
        }
        
        public static string GetString5204()
        {
            return ae[5204] ?? af(5204, 123398, 8);
        }
        
        public static string GetString5205()
        {
            return ae[5205] ?? af(5205, 123406, 8);
        }
        
        public static string GetString5206()
        {
            return ae[5206] ?? af(5206, 123414, 8);
        }
        
        public static string GetString5207()
        {
            return ae[5207] ?? af(5207, 123422, 8);
        }
        
        public static string GetString5208()
        {
            return ae[5208] ?? af(5208, 123430, 8);
        }
        
        public static string GetString5209()
        {
            return ae[5209] ?? af(5209, 123438, 8);
        }
        
        public static string GetString5210()
        {
            return ae[5210] ?? af(5210, 123446, 8);
        }
        
        public static string GetString5211()
        {
            return ae[5211] ?? af(5211, 123454, 8);
        }
        
        public static string GetString5212()
        {
            return ae[5212] ?? af(5212, 123462, 8);
        }
        
        public static string GetString5213()
        {
            return ae[5213] ?? af(5213, 123470, 8);
        }
        
        public static string GetString5214()
        {
            return ae[5214] ?? af(5214, 123478, 8);
        }
        
        /// <summary>
        /// 123486 + 9 = 123495 for GetString5216.
        /// </summary>
        public static string GetString5215()
        {
            return ae[5215] ?? af(5215, 123486, 9);
        }
        
        public static string GetString5216()
        {
            return ae[5216] ?? af(5216, 123495, 8);
        }
        
        public static string GetString5217()
        {
            return ae[5217] ?? af(5217, 123503, 8);
        }
        
        /// <summary>
        /// Seven getters, 5218 to 5224, use 10: 123511 + 7 × 10 = 123581, the second argument of
        /// GetString5225.
        /// </summary>
        public static string GetString5218()
        {
            return ae[5218] ?? af(5218, 123511, 10);
        }
        
        public static string GetString5219()
        {
            return ae[5219] ?? af(5219, 123521, 10);
        }
        
        public static string GetString5220()
        {
            return ae[5220] ?? af(5220, 123531, 10);
        }
        
        public static string GetString5221()
        {
            return ae[5221] ?? af(5221, 123541, 10);
        }
        
        public static string GetString5222()
        {
            return ae[5222] ?? af(5222, 123551, 10);
        }
        
        public static string GetString5223()
        {
            return ae[5223] ?? af(5223, 123561, 10);
        }
        
        public static string GetString5224()
        {
            return ae[5224] ?? af(5224, 123571, 10);
        }
        
        /// <summary>
        /// 123581 + 15 = 123596 and 123596 + 23 = 123619 give the second arguments of the next two
        /// getters.
        /// </summary>
        public static string GetString5225()
        {
            return ae[5225] ?? af(5225, 123581, 15);
        }
        
        public static string GetString5226()
        {
            return ae[5226] ?? af(5226, 123596, 23);
        }
        
        /// <summary>
        /// 256 is by far the largest third argument here: 123619 + 256 = 123875, the second
        /// argument of GetString5228.
        /// </summary>
        public static string GetString5227()
        {
            return ae[5227] ?? af(5227, 123619, 256);
        }
        
        public static string GetString5228()
        {
            return ae[5228] ?? af(5228, 123875, 57);
        }
        
        /// <summary>
        /// Last getter of this part; its arguments reach 123932 + 60 = 123992.
        /// </summary>
        public static string GetString5229()
        {
            // As in every getter here, ae[5229] is checked first, so af runs only while that entry
            // is null.
            return ae[5229] ?? af(5229, 123932, 60);
        }
    }
}

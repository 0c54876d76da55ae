using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
#if AREA_RTD // the RTD server (067) is not in the build yet
using TradingPlatform.RTD;
#endif

namespace g
{
  internal partial class qf
  {
    /// <summary>
    /// Every accessor here follows one pattern: return the entry of th at the given index if it is
    /// non-null, otherwise call ti. The first argument to ti always equals that th index, so keep
    /// the two numbers identical when adding or editing an accessor.
    /// </summary>
    public static string 남낖()
    {
      // The second and third arguments chain together: each accessor's second argument is the
      // previous one's second plus third. Here 118545 + 217 = 118762, which is the second argument
      // of the next accessor.
      return qf.th[4816] ?? qf.ti(4816, 118545, 217);
    }

    /// <summary>
    /// 118762 + 11 = 118773, the second argument used by the next accessor. Changing a third
    /// argument shifts every later second argument.
    /// </summary>
    public static string 남넃()
    {
      return qf.th[4817] ?? qf.ti(4817, 118762, 11);
    }

    public static string 남냔()
    {
      return qf.th[4818] ?? qf.ti(4818, 118773, 11);
    }

    public static string 남냦()
    {
      return qf.th[4819] ?? qf.ti(4819, 118784, 12);
    }

    public static string 남냳()
    {
      return qf.th[4820] ?? qf.ti(4820, 118796, 13);
    }

    public static string 남넋()
    {
      return qf.th[4821] ?? qf.ti(4821, 118809, 14);
    }

    public static string 남냍()
    {
      return qf.th[4822] ?? qf.ti(4822, 118823, 18);
    }

    public static string 남냉()
    {
      return qf.th[4823] ?? qf.ti(4823, 118841, 21);
    }

    public static string 남냰()
    {
      return qf.th[4824] ?? qf.ti(4824, 118862, 7);
    }

    public static string 남넆()
    {
      // One of the longer entries: 118869 + 219 = 119088, which the next accessor picks up.
      return qf.th[4825] ?? qf.ti(4825, 118869, 219);
    }

    public static string 남냨()
    {
      return qf.th[4826] ?? qf.ti(4826, 119088, 13);
    }

    public static string 남냺()
    {
      return qf.th[4827] ?? qf.ti(4827, 119101, 13);
    }

    public static string 남낳()
    {
      return qf.th[4828] ?? qf.ti(4828, 119114, 12);
    }

    public static string 남냈()
    {
      return qf.th[4829] ?? qf.ti(4829, 119126, 13);
    }

    public static string 남낛()
    {
      return qf.th[4830] ?? qf.ti(4830, 119139, 37);
    }

    public static string 남냫()
    {
      return qf.th[4831] ?? qf.ti(4831, 119176, 23);
    }

    public static string 남넀()
    {
      return qf.th[4832] ?? qf.ti(4832, 119199, 28);
    }

    public static string 남냹()
    {
      return qf.th[4833] ?? qf.ti(4833, 119227, 14);
    }

    public static string 남넉()
    {
      return qf.th[4834] ?? qf.ti(4834, 119241, 21);
    }

    public static string 남낥()
    {
      return qf.th[4835] ?? qf.ti(4835, 119262, 23);
    }

    public static string 남낼()
    {
      return qf.th[4836] ?? qf.ti(4836, 119285, 6);
    }

    public static string 남냥()
    {
      return qf.th[4837] ?? qf.ti(4837, 119291, 14);
    }

    public static string 남냽()
    {
      return qf.th[4838] ?? qf.ti(4838, 119305, 24);
    }

    public static string 남낝()
    {
      return qf.th[4839] ?? qf.ti(4839, 119329, 9);
    }

    public static string 남낹()
    {
      return qf.th[4840] ?? qf.ti(4840, 119338, 10);
    }

    public static string 남내()
    {
      return qf.th[4841] ?? qf.ti(4841, 119348, 19);
    }

    public static string 남낯()
    {
      return qf.th[4842] ?? qf.ti(4842, 119367, 9);
    }

    public static string 남낪()
    {
      return qf.th[4843] ?? qf.ti(4843, 119376, 12);
    }

    public static string 남낱()
    {
      return qf.th[4844] ?? qf.ti(4844, 119388, 20);
    }

    public static string 남냓()
    {
      return qf.th[4845] ?? qf.ti(4845, 119408, 4);
    }

    public static string 남냷()
    {
      return qf.th[4846] ?? qf.ti(4846, 119412, 26);
    }

    public static string 남냌()
    {
      return qf.th[4847] ?? qf.ti(4847, 119438, 12);
    }

    public static string 남냊()
    {
      return qf.th[4848] ?? qf.ti(4848, 119450, 9);
    }

    public static string 남냛()
    {
      // 119459 + 184 = 119643, continuing the chain into the next accessor.
      return qf.th[4849] ?? qf.ti(4849, 119459, 184);
    }

    public static string 남낧()
    {
      return qf.th[4850] ?? qf.ti(4850, 119643, 7);
    }

    public static string 남냲()
    {
      return qf.th[4851] ?? qf.ti(4851, 119650, 13);
    }

    public static string 남넂()
    {
      return qf.th[4852] ?? qf.ti(4852, 119663, 11);
    }

    public static string 남냏()
    {
      return qf.th[4853] ?? qf.ti(4853, 119674, 11);
    }

    public static string 남널()
    {
      return qf.th[4854] ?? qf.ti(4854, 119685, 14);
    }

    public static string 남냢()
    {
      return qf.th[4855] ?? qf.ti(4855, 119699, 12);
    }

    public static string 남냙()
    {
      return qf.th[4856] ?? qf.ti(4856, 119711, 11);
    }

    public static string 남넅()
    {
      return qf.th[4857] ?? qf.ti(4857, 119722, 22);
    }

    public static string 남냑()
    {
      return qf.th[4858] ?? qf.ti(4858, 119744, 22);
    }

    public static string 남나()
    {
      return qf.th[4859] ?? qf.ti(4859, 119766, 12);
    }

    public static string 남넍()
    {
      return qf.th[4860] ?? qf.ti(4860, 119778, 15);
    }

    public static string 남냅()
    {
      return qf.th[4861] ?? qf.ti(4861, 119793, 13);
    }

    public static string 남낞()
    {
      return qf.th[4862] ?? qf.ti(4862, 119806, 12);
    }

    public static string 남낮()
    {
      return qf.th[4863] ?? qf.ti(4863, 119818, 19);
    }

    /// <summary>
    /// The name prefix changes here but the th indices and the second-argument chain carry on
    /// unbroken from 4863 to 4864. The prefix does not reset the numbering.
    /// </summary>
    public static string 낺낿()
    {
      return qf.th[4864] ?? qf.ti(4864, 119837, 16);
    }

    public static string 낺낒()
    {
      return qf.th[4865] ?? qf.ti(4865, 119853, 18);
    }

    public static string 낺낭()
    {
      return qf.th[4866] ?? qf.ti(4866, 119871, 16);
    }

    public static string 낺넌()
    {
      return qf.th[4867] ?? qf.ti(4867, 119887, 13);
    }

    public static string 낺냶()
    {
      return qf.th[4868] ?? qf.ti(4868, 119900, 15);
    }

    public static string 낺냎()
    {
      return qf.th[4869] ?? qf.ti(4869, 119915, 20);
    }

    public static string 낺낰()
    {
      return qf.th[4870] ?? qf.ti(4870, 119935, 18);
    }

    public static string 낺낣()
    {
      return qf.th[4871] ?? qf.ti(4871, 119953, 20);
    }

    public static string 낺냯()
    {
      return qf.th[4872] ?? qf.ti(4872, 119973, 24);
    }

    public static string 낺냬()
    {
      return qf.th[4873] ?? qf.ti(4873, 119997, 23);
    }

    public static string 낺납()
    {
      return qf.th[4874] ?? qf.ti(4874, 120020, 7);
    }

    public static string 낺낷()
    {
      return qf.th[4875] ?? qf.ti(4875, 120027, 7);
    }

    public static string 낺냂()
    {
      return qf.th[4876] ?? qf.ti(4876, 120034, 7);
    }

    public static string 낺낤()
    {
      return qf.th[4877] ?? qf.ti(4877, 120041, 7);
    }

    public static string 낺냭()
    {
      return qf.th[4878] ?? qf.ti(4878, 120048, 7);
    }

    public static string 낺너()
    {
      return qf.th[4879] ?? qf.ti(4879, 120055, 7);
    }

    public static string 낺난()
    {
      return qf.th[4880] ?? qf.ti(4880, 120062, 7);
    }

    public static string 낺냣()
    {
      return qf.th[4881] ?? qf.ti(4881, 120069, 7);
    }

    public static string 낺넎()
    {
      return qf.th[4882] ?? qf.ti(4882, 120076, 7);
    }

    public static string 낺냤()
    {
      return qf.th[4883] ?? qf.ti(4883, 120083, 7);
    }

    public static string 낺냡()
    {
      return qf.th[4884] ?? qf.ti(4884, 120090, 19);
    }

    public static string 낺낙()
    {
      return qf.th[4885] ?? qf.ti(4885, 120109, 12);
    }

    public static string 낺낗()
    {
      return qf.th[4886] ?? qf.ti(4886, 120121, 11);
    }

    public static string 낺냕()
    {
      return qf.th[4887] ?? qf.ti(4887, 120132, 23);
    }

    public static string 낺냀()
    {
      return qf.th[4888] ?? qf.ti(4888, 120155, 13);
    }

    public static string 낺냞()
    {
      return qf.th[4889] ?? qf.ti(4889, 120168, 154);
    }

    public static string 낺냼()
    {
      return qf.th[4890] ?? qf.ti(4890, 120322, 16);
    }

    public static string 낺넄()
    {
      return qf.th[4891] ?? qf.ti(4891, 120338, 37);
    }

    public static string 낺냮()
    {
      return qf.th[4892] ?? qf.ti(4892, 120375, 24);
    }

    public static string 낺냴()
    {
      return qf.th[4893] ?? qf.ti(4893, 120399, 34);
    }

    public static string 낺냖()
    {
      return qf.th[4894] ?? qf.ti(4894, 120433, 10);
    }

    public static string 낺냄()
    {
      return qf.th[4895] ?? qf.ti(4895, 120443, 10);
    }

    public static string 낺냋()
    {
      return qf.th[4896] ?? qf.ti(4896, 120453, 15);
    }

    public static string 낺낟()
    {
      return qf.th[4897] ?? qf.ti(4897, 120468, 168);
    }

    public static string 낺냆()
    {
      return qf.th[4898] ?? qf.ti(4898, 120636, 10);
    }

    public static string 낺냘()
    {
      return qf.th[4899] ?? qf.ti(4899, 120646, 182);
    }

    public static string 낺날()
    {
      return qf.th[4900] ?? qf.ti(4900, 120828, 11);
    }

    public static string 낺남()
    {
      return qf.th[4901] ?? qf.ti(4901, 120839, 13);
    }

    public static string 낺낺()
    {
      return qf.th[4902] ?? qf.ti(4902, 120852, 15);
    }

    public static string 낺낚()
    {
      return qf.th[4903] ?? qf.ti(4903, 120867, 14);
    }

    public static string 낺냸()
    {
      return qf.th[4904] ?? qf.ti(4904, 120881, 17);
    }

    public static string 낺낸()
    {
      return qf.th[4905] ?? qf.ti(4905, 120898, 11);
    }

    public static string 낺낦()
    {
      return qf.th[4906] ?? qf.ti(4906, 120909, 13);
    }

    public static string 낺낽()
    {
      return qf.th[4907] ?? qf.ti(4907, 120922, 12);
    }

    public static string 낺냵()
    {
      return qf.th[4908] ?? qf.ti(4908, 120934, 15);
    }

    public static string 낺냚()
    {
      return qf.th[4909] ?? qf.ti(4909, 120949, 13);
    }

    /// <summary>
    /// Short entry: 120962 + 2 = 120964, the next second argument.
    /// </summary>
    public static string 낺냇()
    {
      return qf.th[4910] ?? qf.ti(4910, 120962, 2);
    }

    public static string 낺넁()
    {
      return qf.th[4911] ?? qf.ti(4911, 120964, 8);
    }

    public static string 낺넏()
    {
      return qf.th[4912] ?? qf.ti(4912, 120972, 17);
    }

    public static string 낺냧()
    {
      return qf.th[4913] ?? qf.ti(4913, 120989, 10);
    }

    public static string 낺냪()
    {
      return qf.th[4914] ?? qf.ti(4914, 120999, 180);
    }

    public static string 낺냟()
    {
      return qf.th[4915] ?? qf.ti(4915, 121179, 5);
    }

    public static string 낺넑()
    {
      return qf.th[4916] ?? qf.ti(4916, 121184, 5);
    }

    public static string 낺낵()
    {
      return qf.th[4917] ?? qf.ti(4917, 121189, 15);
    }

    public static string 낺났()
    {
      return qf.th[4918] ?? qf.ti(4918, 121204, 177);
    }

    public static string 낺낡()
    {
      return qf.th[4919] ?? qf.ti(4919, 121381, 10);
    }

    public static string 낺낲()
    {
      return qf.th[4920] ?? qf.ti(4920, 121391, 10);
    }

    public static string 낺낕()
    {
      return qf.th[4921] ?? qf.ti(4921, 121401, 15);
    }

    public static string 낺낢()
    {
      return qf.th[4922] ?? qf.ti(4922, 121416, 26);
    }

    public static string 낺낶()
    {
      return qf.th[4923] ?? qf.ti(4923, 121442, 187);
    }

    public static string 낺낾()
    {
      return qf.th[4924] ?? qf.ti(4924, 121629, 21);
    }

    public static string 낺낓()
    {
      return qf.th[4925] ?? qf.ti(4925, 121650, 21);
    }

    public static string 낺낻()
    {
      return qf.th[4926] ?? qf.ti(4926, 121671, 15);
    }

    public static string 낺냐()
    {
      return qf.th[4927] ?? qf.ti(4927, 121686, 24);
    }

    public static string 낺냝()
    {
      return qf.th[4928] ?? qf.ti(4928, 121710, 187);
    }

    public static string 낺냜()
    {
      return qf.th[4929] ?? qf.ti(4929, 121897, 19);
    }

    public static string 낺냻()
    {
      return qf.th[4930] ?? qf.ti(4930, 121916, 19);
    }

    public static string 낺냁()
    {
      return qf.th[4931] ?? qf.ti(4931, 121935, 25);
    }

    public static string 낺냱()
    {
      return qf.th[4932] ?? qf.ti(4932, 121960, 186);
    }

    public static string 낺냠()
    {
      return qf.th[4933] ?? qf.ti(4933, 122146, 20);
    }

    public static string 낺낔()
    {
      return qf.th[4934] ?? qf.ti(4934, 122166, 20);
    }

    public static string 낺냩()
    {
      return qf.th[4935] ?? qf.ti(4935, 122186, 16);
    }

    public static string 낺냗()
    {
      return qf.th[4936] ?? qf.ti(4936, 122202, 17);
    }

    public static string 낺냿()
    {
      return qf.th[4937] ?? qf.ti(4937, 122219, 188);
    }

    public static string 낺낫()
    {
      return qf.th[4938] ?? qf.ti(4938, 122407, 13);
    }

    public static string 낺넊()
    {
      return qf.th[4939] ?? qf.ti(4939, 122420, 177);
    }

    public static string 낺냃()
    {
      return qf.th[4940] ?? qf.ti(4940, 122597, 8);
    }

    public static string 낺냒()
    {
      return qf.th[4941] ?? qf.ti(4941, 122605, 8);
    }

    public static string 낺넇()
    {
      return qf.th[4942] ?? qf.ti(4942, 122613, 9);
    }

    public static string 낺냾()
    {
      return qf.th[4943] ?? qf.ti(4943, 122622, 176);
    }

    public static string 낺낖()
    {
      return qf.th[4944] ?? qf.ti(4944, 122798, 27);
    }

    public static string 낺넃()
    {
      return qf.th[4945] ?? qf.ti(4945, 122825, 8);
    }

    public static string 낺냔()
    {
      return qf.th[4946] ?? qf.ti(4946, 122833, 198);
    }

    public static string 낺냦()
    {
      return qf.th[4947] ?? qf.ti(4947, 123031, 13);
    }

    public static string 낺냳()
    {
      return qf.th[4948] ?? qf.ti(4948, 123044, 15);
    }

    public static string 낺넋()
    {
      return qf.th[4949] ?? qf.ti(4949, 123059, 12);
    }

    public static string 낺냍()
    {
      return qf.th[4950] ?? qf.ti(4950, 123071, 15);
    }

    public static string 낺냉()
    {
      return qf.th[4951] ?? qf.ti(4951, 123086, 14);
    }

    public static string 낺냰()
    {
      return qf.th[4952] ?? qf.ti(4952, 123100, 16);
    }

    public static string 낺넆()
    {
      return qf.th[4953] ?? qf.ti(4953, 123116, 13);
    }

    public static string 낺냨()
    {
      return qf.th[4954] ?? qf.ti(4954, 123129, 16);
    }

    public static string 낺냺()
    {
      return qf.th[4955] ?? qf.ti(4955, 123145, 17);
    }

    public static string 낺낳()
    {
      return qf.th[4956] ?? qf.ti(4956, 123162, 28);
    }

    public static string 낺냈()
    {
      return qf.th[4957] ?? qf.ti(4957, 123190, 16);
    }

    public static string 낺낛()
    {
      return qf.th[4958] ?? qf.ti(4958, 123206, 34);
    }

    public static string 낺냫()
    {
      return qf.th[4959] ?? qf.ti(4959, 123240, 13);
    }

    public static string 낺넀()
    {
      return qf.th[4960] ?? qf.ti(4960, 123253, 21);
    }

    public static string 낺냹()
    {
      return qf.th[4961] ?? qf.ti(4961, 123274, 198);
    }

    public static string 낺넉()
    {
      return qf.th[4962] ?? qf.ti(4962, 123472, 11);
    }

    public static string 낺낥()
    {
      return qf.th[4963] ?? qf.ti(4963, 123483, 11);
    }

    public static string 낺낼()
    {
      return qf.th[4964] ?? qf.ti(4964, 123494, 14);
    }

    public static string 낺냥()
    {
      return qf.th[4965] ?? qf.ti(4965, 123508, 201);
    }

    public static string 낺냽()
    {
      return qf.th[4966] ?? qf.ti(4966, 123709, 11);
    }

    public static string 낺낝()
    {
      return qf.th[4967] ?? qf.ti(4967, 123720, 10);
    }

    public static string 낺낹()
    {
      return qf.th[4968] ?? qf.ti(4968, 123730, 5);
    }

    public static string 낺내()
    {
      return qf.th[4969] ?? qf.ti(4969, 123735, 18);
    }

    public static string 낺낯()
    {
      return qf.th[4970] ?? qf.ti(4970, 123753, 14);
    }

    public static string 낺낪()
    {
      return qf.th[4971] ?? qf.ti(4971, 123767, 18);
    }

    public static string 낺낱()
    {
      return qf.th[4972] ?? qf.ti(4972, 123785, 14);
    }

    public static string 낺냓()
    {
      return qf.th[4973] ?? qf.ti(4973, 123799, 8);
    }

    public static string 낺냷()
    {
      return qf.th[4974] ?? qf.ti(4974, 123807, 13);
    }

    public static string 낺냌()
    {
      return qf.th[4975] ?? qf.ti(4975, 123820, 15);
    }

    public static string 낺냊()
    {
      return qf.th[4976] ?? qf.ti(4976, 123835, 16);
    }

    public static string 낺냛()
    {
      return qf.th[4977] ?? qf.ti(4977, 123851, 20);
    }

    public static string 낺낧()
    {
      return qf.th[4978] ?? qf.ti(4978, 123871, 7);
    }

    public static string 낺냲()
    {
      return qf.th[4979] ?? qf.ti(4979, 123878, 18);
    }

    public static string 낺넂()
    {
      return qf.th[4980] ?? qf.ti(4980, 123896, 14);
    }

    public static string 낺냏()
    {
      return qf.th[4981] ?? qf.ti(4981, 123910, 223);
    }

    public static string 낺널()
    {
      return qf.th[4982] ?? qf.ti(4982, 124133, 13);
    }

    public static string 낺냢()
    {
      return qf.th[4983] ?? qf.ti(4983, 124146, 22);
    }

    public static string 낺냙()
    {
      return qf.th[4984] ?? qf.ti(4984, 124168, 22);
    }

    public static string 낺넅()
    {
      return qf.th[4985] ?? qf.ti(4985, 124190, 18);
    }

    public static string 낺냑()
    {
      return qf.th[4986] ?? qf.ti(4986, 124208, 18);
    }

    public static string 낺나()
    {
      return qf.th[4987] ?? qf.ti(4987, 124226, 217);
    }

    public static string 낺넍()
    {
      return qf.th[4988] ?? qf.ti(4988, 124443, 23);
    }

    public static string 낺냅()
    {
      return qf.th[4989] ?? qf.ti(4989, 124466, 23);
    }

    public static string 낺낞()
    {
      return qf.th[4990] ?? qf.ti(4990, 124489, 28);
    }

    public static string 낺낮()
    {
      return qf.th[4991] ?? qf.ti(4991, 124517, 28);
    }

    /// <summary>
    /// Another prefix change. Index 4992 follows 4991, and 124517 + 28 = 124545 keeps the chain
    /// intact.
    /// </summary>
    public static string 낚낿()
    {
      return qf.th[4992] ?? qf.ti(4992, 124545, 24);
    }

    public static string 낚낒()
    {
      return qf.th[4993] ?? qf.ti(4993, 124569, 17);
    }

    public static string 낚낭()
    {
      return qf.th[4994] ?? qf.ti(4994, 124586, 221);
    }

    public static string 낚넌()
    {
      return qf.th[4995] ?? qf.ti(4995, 124807, 22);
    }

    public static string 낚냶()
    {
      return qf.th[4996] ?? qf.ti(4996, 124829, 22);
    }

    public static string 낚냎()
    {
      return qf.th[4997] ?? qf.ti(4997, 124851, 20);
    }

    public static string 낚낰()
    {
      return qf.th[4998] ?? qf.ti(4998, 124871, 20);
    }

    public static string 낚낣()
    {
      return qf.th[4999] ?? qf.ti(4999, 124891, 16);
    }

    public static string 낚냯()
    {
      return qf.th[5000] ?? qf.ti(5000, 124907, 215);
    }

    public static string 낚냬()
    {
      return qf.th[5001] ?? qf.ti(5001, 125122, 22);
    }

    public static string 낚납()
    {
      return qf.th[5002] ?? qf.ti(5002, 125144, 22);
    }

    public static string 낚낷()
    {
      return qf.th[5003] ?? qf.ti(5003, 125166, 6);
    }

    public static string 낚냂()
    {
      return qf.th[5004] ?? qf.ti(5004, 125172, 9);
    }

    public static string 낚낤()
    {
      return qf.th[5005] ?? qf.ti(5005, 125181, 5);
    }

    public static string 낚냭()
    {
      return qf.th[5006] ?? qf.ti(5006, 125186, 5);
    }

    public static string 낚너()
    {
      return qf.th[5007] ?? qf.ti(5007, 125191, 5);
    }

    public static string 낚난()
    {
      return qf.th[5008] ?? qf.ti(5008, 125196, 4);
    }

    public static string 낚냣()
    {
      return qf.th[5009] ?? qf.ti(5009, 125200, 3);
    }

    public static string 낚넎()
    {
      return qf.th[5010] ?? qf.ti(5010, 125203, 10);
    }

    public static string 낚냤()
    {
      return qf.th[5011] ?? qf.ti(5011, 125213, 11);
    }

    public static string 낚냡()
    {
      return qf.th[5012] ?? qf.ti(5012, 125224, 12);
    }

    public static string 낚낙()
    {
      return qf.th[5013] ?? qf.ti(5013, 125236, 169);
    }

    public static string 낚낗()
    {
      return qf.th[5014] ?? qf.ti(5014, 125405, 13);
    }

    public static string 낚냕()
    {
      return qf.th[5015] ?? qf.ti(5015, 125418, 7);
    }

    public static string 낚냀()
    {
      return qf.th[5016] ?? qf.ti(5016, 125425, 7);
    }

    public static string 낚냞()
    {
      return qf.th[5017] ?? qf.ti(5017, 125432, 7);
    }

    public static string 낚냼()
    {
      return qf.th[5018] ?? qf.ti(5018, 125439, 6);
    }

    public static string 낚넄()
    {
      return qf.th[5019] ?? qf.ti(5019, 125445, 5);
    }

    /// <summary>
    /// Three consecutive two-length entries follow: 125450, 125452 and 125454.
    /// </summary>
    public static string 낚냮()
    {
      return qf.th[5020] ?? qf.ti(5020, 125450, 2);
    }

    public static string 낚냴()
    {
      return qf.th[5021] ?? qf.ti(5021, 125452, 2);
    }

    public static string 낚냖()
    {
      return qf.th[5022] ?? qf.ti(5022, 125454, 2);
    }

    public static string 낚냄()
    {
      return qf.th[5023] ?? qf.ti(5023, 125456, 7);
    }

    public static string 낚냋()
    {
      return qf.th[5024] ?? qf.ti(5024, 125463, 7);
    }

    public static string 낚낟()
    {
      return qf.th[5025] ?? qf.ti(5025, 125470, 12);
    }

    public static string 낚냆()
    {
      return qf.th[5026] ?? qf.ti(5026, 125482, 181);
    }

    public static string 낚냘()
    {
      return qf.th[5027] ?? qf.ti(5027, 125663, 23);
    }

    public static string 낚날()
    {
      return qf.th[5028] ?? qf.ti(5028, 125686, 14);
    }

    public static string 낚남()
    {
      return qf.th[5029] ?? qf.ti(5029, 125700, 216);
    }

    public static string 낚낺()
    {
      return qf.th[5030] ?? qf.ti(5030, 125916, 23);
    }

    public static string 낚낚()
    {
      return qf.th[5031] ?? qf.ti(5031, 125939, 14);
    }

    public static string 낚냸()
    {
      // Last accessor in this block. 125953 + 216 = 126169 would be the second argument for an
      // index 5033 if the table continued.
      return qf.th[5032] ?? qf.ti(5032, 125953, 216);
    }
  }
}

namespace Platform.Renderers.LadderView.Model
{
  [Obfuscation(Exclude = true)]
  internal enum MDOrderSide
  {
    /// <summary>
    /// Bid is the default value, 0, of this enum.
    /// </summary>
    Bid,
    Offer,
  }

  /// <summary>
  /// Member names are kept as written for the same reason as MDOrderSide. The Description
  /// attributes carry the display text, so a display string can change without renaming a member.
  /// </summary>
  [Obfuscation(Exclude = true)]
  internal enum PriceLevelMDColoringModeRepeatType
  {
    /// <summary>
    /// ExtendedLastTier is 0 and is therefore what an uninitialised field of this type holds.
    /// </summary>
    [Description("Extended last tier")] ExtendedLastTier,
    [Description("Repeted")] Repeted,
  }
}

namespace TradingPlatform.PresentationLayer.Exporting
{
  /// <summary>
  /// Declaration order gives StringType = 0, NumericType = 1, DateTime = 2. Inserting a member in
  /// the middle renumbers the ones after it.
  /// </summary>
  public enum ColumnValueType
  {
    StringType,
    NumericType,
    DateTime,
    Unknown = StringType,
    Numeric = NumericType,
    Date = DateTime,
    Decimal,
    Double,
    Price,
    String,
  }

  public interface IExporter
  {
    /// <summary>
    /// Kept separate from Extension so an implementation can expose one text alongside the comment
    /// and the bare extension separately.
    /// </summary>
    string ExtensionWithComment { get; }

    string Extension { get; }

    string Name { get; }

    /// <summary>
    /// Failure is reported through the error out parameter rather than a return value, so callers
    /// need to check it after every call.
    /// </summary>
    void Export(
      ExporterParams exporterParams,
      out string error);
  }
}

namespace TradingPlatform.PresentationLayer.Plugins
{
  /// <summary>
  /// Commands are identified by enum value. The order is part of the numbering, so new commands
  /// belong at the end to keep existing values stable.
  /// </summary>
  public enum ApplicationCommandType
  {
    OpenPlugin,
    SetParent,
    CreateWorkspace,
    SetWorkspace,
    RemoveWorkspace,
    SaveAsWorkspace,
    SelectPlugins,
    GetPluginByID,
    PlaySound,
    LockWorkspace,
    RenameWorkspace,
    OpenFile,
    CloseControlCenter,
    ExitApplication,
    CorrectPosition,
    Export,
    GetExporters,
    GetSettingsFromTemplate,
    GetAllowedTemplates,
    SaveFile,
    BackupSettings,
    RecoverSettings,
    SaveTemplate,
    SaveAsDefault,
    SetLastSelectedAccount,
    MakeScreenshot,
    ActivatePlugin,
    SetFullScreenMode,
    GetTemplates,
    GetPlugins,
    LockApplication,
    ToggleTradingStatus,
    SaveIndicatorsTemplate,
    RenameIndicatorsTemplate,
    DeleteIndicatorsTemplate,
    GetIndicatorsTemplates,
    GetSettingsFromIndicatorsTemplate,
    SaveWorkspace,
  }

  /// <summary>
  /// None is 0, so a default-initialised value means not bindable.
  /// </summary>
  public enum BindingBehaviour
  {
    None,
    Bindable,
    BindAll,
    DoesntClingToScreenEdges,
    HotKeysOnChart,
    Independent,
    Native,
    OnlyInParentWindow,
    Show,
  }

  /// <summary>
  /// Default is 0. None is deliberately last, so it is not the zero value.
  /// </summary>
  public enum BrowserUsageType
  {
    Default,
    Alternative,
    None,
    Active,
    Always,
    AsPeer,
    Automatic,
    Bind,
    Browser,
    BuiltIn,
    CefV84,
    Charts,
    ChildMainWindow,
    ChromiumWithLibWebView,
    Control,
    CurrentProfile,
    Deferred,
    Embedded,
    Enabled,
    Facade,
    Forbidden,
    GPU,
    HeaderAndData,
    Local,
    LoginSystem,
    Minimal,
    Native,
    NativeBrowsers,
    No,
    Off,
    Offline,
    Offscreen,
    OnDemand,
    Partial,
    PreventReload,
    ReducedPriority,
    RenderingOnly,
    Resizable,
    Responsive,
    ScriptWindow,
    Standard,
    Static,
    TemplateOnly,
    Trades,
    Unauthorized,
    UtilityProcess,
    WITH_JS_OBJECTS,
    Webview2,
    Full = Browser, // the watchlist's name: the panel's whole view is the browser
  }

  /// <summary>
  /// NoCache is the zero value and therefore the behaviour when nothing is set.
  /// </summary>
  public enum CachingBehavior
  {
    NoCache,
    LazySingleton,
    Allow,
    Always,
    AlwaysCache,
    AlwaysCacheLocal,
    CacheObjects,
    CacheOnFirstShow,
    CacheWhenClosed,
    Cached,
    CachedLazyLoad,
    Caching,
    Destroy,
    Disable,
    DoNotCache,
    DontRemember,
    Enabled,
    EnabledWithTimeout,
    EnabledWrapPosition,
    Full,
    Hide,
    HideCache,
    HideWindow,
    IgnoreCalled,
    KeepAlive,
    KeepInMemory,
    Never,
    NeverCache,
    NoCaching,
    None,
    Normal,
    Off,
    On,
    OnClose,
    OnDemand,
    OnMinimize,
    OnceForSingleWindow,
    OnlyWindow,
    OpenOnce,
    PerApplication,
    PerSecurityAccount,
    Remember,
    ReuseSingleInstance,
    SaveAfterClose,
    SaveState,
    Share,
    Singleton,
    Singletone,
    StaticMarker,
    TemporaryCache,
    UnloadWhenInactive,
    UntilPluginClose,
    Visibility,
    WINDOW_AT_SAME_LOCATION,
    OneInstancePerLayout,
  }

  public enum ContextMenuType
  {
    Text,
    Icon,
    Default,
    Editable,
    Help,
    Native,
    OnControl,
    Regular,
  }

  /// <summary>
  /// Right is 0 and is the direction an unset value gives.
  /// </summary>
  public enum CountdownDirection
  {
    [Description("Right")] Right,
    [Description("Left")] Left,
    RemovingLeft,
    RemovingRight,
  }

  public enum DisplayStyle
  {
    None,
    Block,
  }

  /// <summary>
  /// Description text is the user-facing label. Default is the zero value.
  /// </summary>
  public enum FormattedValueMode
  {
    [Description("Default")] Default,
    [Description("Round to")] RoundTo,
    [Description("Abbreviate")] Abbreviate,
  }

  /// <summary>
  /// These actions pair with IHtmlBindable.UpdateHtml, whose value string is read according to the
  /// chosen action.
  /// </summary>
  public enum HtmlAction
  {
    AddClass,
    RemoveClass,
    SetClass,
    RemoveElement,
    SetInnerHtml,
    SetValue,
    SetValueString,
    SetChecked,
    SetSelectedIndex,
    SetDisabled,
    SetTooltip,
    SetImageSrc,
    SetVisible,
    SetSelectAll,
    SetAttributeFor,
    SetAttributeMin,
    SetAttributeMax,
    SetAttributeStep,
    SetAttributeName,
    SetDisplay,
    SetWidth,
    SetWidthPerCent,
    SetHeight,
    SetTop,
    SetLeft,
    SetRight,
    SetBackgroundColor,
    SetAttributePlaceHolder,
    CallFocus,
    CallBlur,
    InvokeJs,
    SetAttributeStyle,
    SetAttributeType,
    SetColor,
    SetTextContent,
    ADD_CLASS,
    Add,
    AddAttribute,
    AddClassName,
    AddCssClass,
    AddCssClasses,
    AddStyle,
    AddToEvaluateScriptQueue,
    Append,
    AppendClass,
    Attribute,
    AttributeChange,
    BackColor,
    BackgroundColor,
    CLEAR,
    CLOSE,
    ChangeHtmlContent,
    ChangeProperty,
    ChangeStyleFontColor,
    Checked,
    Class,
    ClassAdd,
    ClassAttachSystem,
    ClassName,
    ClassRemove,
    ClassRemoveSystem,
    Clear,
    Collapse,
    ColorFilter,
    Content,
    Delete,
    DeleteChildren,
    Destroy,
    Details,
    Disable,
    DisableClass,
    Disabled,
    Display,
    DoInJavaScript,
    Enable,
    EnableClass,
    ExecFunction,
    Execute,
    ExecuteJS,
    ExecuteScript,
    Focus,
    For,
    ForeColor2,
    Hide,
    Html,
    HtmlText,
    HtmlTitle,
    Inner,
    InnerHTML,
    InnerHtml,
    InnerText,
    InsertBeforeEnd,
    Javascript,
    JsExecute,
    Label,
    Opacity,
    OuterHtml,
    REMOVE,
    Remove,
    RemoveAttribute,
    RemoveChecked,
    RemoveChild,
    RemoveClassName,
    RemoveCssClass,
    RemoveCssClasses,
    RemoveStyle,
    Replace,
    ReplaceAll,
    ReplaceCssClass,
    RunJS,
    RunOnStart,
    Script,
    Set,
    SetAttribute,
    SetBackroundColor,
    SetContent,
    SetCss,
    SetDisabledAttribute,
    SetDisplayBlock,
    SetFocus,
    SetFor,
    SetHidden,
    SetHtml,
    SetImageSource,
    SetInnerHTML,
    SetInnerText,
    SetOptionalAttribute,
    SetOuterHtml,
    SetPlaceHolder,
    SetPlaceholder,
    SetProperty,
    SetStyle,
    SetStyles,
    SetText,
    SetTitle,
    SetToolTip,
    SetVisibility,
    Show,
    Src,
    Style,
    StyleDisplay,
    Text,
    Toggle,
    ToggleClass,
    ToggleClassByBool,
    ToolTipText,
    Update,
    UpdateAttribute,
    UpdateDOM,
    UpdateStyle,
    UpdateText,
    UpdateTooltip,
    UpdateValue,
    Visible,
    addClass,
    hide,
    innerHTML,
    removeClass,
    show,
    EvaluateJavascript, // 060's browser accounts: run the value as script
    HtmlHideContent, // 060's browser accounts: hide the page content the value names
    Value = SetValue, // 046's settings screen's name for a group label's text
  }

  /// <summary>
  /// These actions pair with IHtmlBindable.GetHtmlValue. additionalParam is optional there and
  /// defaults to null.
  /// </summary>
  public enum HtmlGetValueAction
  {
    GetProperty,
    GetElementScreenRectangle,
    GetElementsByClassName,
    IsElementExists,
    IsAnyInputFocused,
    GetAttribute,
    GetWindowSize,
    GetValueByJsQuery,
    Attribute,
    Bounds,
    CheckEditable,
    ElementPosition,
    Eval,
    ExecuteJSWithObjectResponse,
    ExistsElement,
    GetActualBounds,
    GetAttributeValue,
    GetInnerHtml,
    OwnerValue,
    Text,
    WindowSizeAction,
    GetCallResult, // 060's browser accounts: the result of the script the element id holds
  }

  /// <summary>
  /// BeforeEnd is 0 and is also the default used by InsertTemplate.
  /// </summary>
  public enum HtmlInsertPosition
  {
    BeforeEnd,
    AfterBegin,
    AFTER,
    AfterEnd,
    Append,
    BEFORE,
    Before,
    Out,
    Prepend,
    ToEnd,
    afterbegin,
    beforeend,
  }

  /// <summary>
  /// These are the lowercase strings "true" and "false", not bool values, so they can be passed as
  /// the string value that UpdateHtml takes.
  /// </summary>
  public static class HtmlVisibility
  {
    public const string Visible = "true";
    public const string Hidden = "false";
  }

  public interface IAbleToRollover
  {
    IEnumerable<Symbol> GetUsedSymbols();

    /// <summary>
    /// The token lets a caller cancel a rollover already in progress. Implementations should
    /// observe it between steps.
    /// </summary>
    void Rollover(RolloverParameters parameters, CancellationToken token);
  }

  public interface IAggregationSupportedPlugin
  {
    /// <summary>
    /// The aggregation is applied together with a time range, so both arrive in a single call.
    /// </summary>
    void SetAggregation(HistoryAggregation aggregation, DateTimeRange range);
  }

  public interface IApplication
  {
    void SendCommand(ApplicationCommand command);

    ISettingsProvider Settings { get; }

    IBrandingInformation BrandingInformation { get; }

    Account LastSelectedAccount { get; }

    PrivacySettings PrivacySettings { get; }

    /// <summary>
    /// Returned as a long. The unit is set by the implementation.
    /// </summary>
    long GetLastInputTime();

    INotificator Notifications { get; }

    IWorkspace[] Workspaces { get; }

    IPlugin[] Screens { get; }

    IEnvironment Environment { get; }

    ILinkingManager Linking { get; }

    IThemesManager Themes { get; }

    IAlertsManager Alerts { get; }

    /// <summary>
    /// The property name and the type name differ. Callers use the property name as written.
    /// </summary>
#if AREA_RTD
    RTDConnectionManager RDPConnectionManager { get; }
#endif

    /// <summary>
    /// Raised by the implementation. Subscribers added after the event has fired do not see it.
    /// </summary>
    event Action Loaded;

    event Action AnimationTimerTick;

    /// <summary>
    /// The answer depends on the symbol type, so each call site passes the type of the symbol being
    /// shown.
    /// </summary>
    bool NeedDisplayQuantityInLots(SymbolType symbolType);
  }

  /// <summary>
  /// Position, Size and Bounds describe the same rectangle. Setting one is expected to keep the
  /// others consistent.
  /// </summary>
  public interface IBound
  {
    Point Position { get; set; }

    Size Size { get; set; }

    Rectangle Bounds { get; set; }
  }

  public interface IClipboardManager
  {
    void SetTextToClipboard(string text);
  }

  public interface IContainerPlugin
  {
    IPlugin ActivePlugin { get; }
  }

  public interface ICustomPluginTitle
  {
    string Text { get; }

    ICustomPluginTitleUpdateType UpdateType { get; }

    ICustomPluginTitleType Type { get; }
  }

  public enum ICustomPluginTitleType
  {
    Add,
    Replace,
    PostText,
    Suffix,
  }

  public enum ICustomPluginTitleUpdateType
  {
    ByTimer,
    Manually,
    Dynamic,
    Interval,
      OnTimer = ByTimer,
  }

  public interface IDisposeImage
  {
    /// <summary>
    /// The image is passed as a raw handle, so the implementation rather than the garbage collector
    /// releases it.
    /// </summary>
    void DisposeImage(IntPtr image);
  }

  public interface IDrawingToolSupportedPlugin
  {
    void AddDrawingTool(
      DrawingType type,
      IList<SettingItem> settings);
  }

  public interface IEmbeddedChartPlugin
  {
    /// <summary>
    /// Qualified with BusinessLayer to avoid clashing with System.TimeZone from the System import.
    /// </summary>
    BusinessLayer.TimeZone TimeZone { get; set; }
  }

  public interface IEnvironment
  {
    INativeSystemParameters SystemParameters { get; }

    void OpenInExternalBrowser(string url);
  }

  /// <summary>
  /// OnSettingsUpdated lets consumers re-format shown values after GetSettings-driven changes.
  /// </summary>
  public interface IFormattedValueProvider : ICustomizable
  {
    string FormatValue(double value);

    /// <summary>
    /// isLots tells the formatter whether quantity is already in lots. The symbol supplies what the
    /// formatting needs.
    /// </summary>
    string FormatQuantity(double quantity, Symbol symbol, bool isLots);

    /// <summary>
    /// separatorSortIndex is passed in so the returned items can be ordered relative to the
    /// caller's other settings.
    /// </summary>
    IList<SettingItem> GetSettings(int separatorSortIndex);

    event Action OnSettingsUpdated;
  }

  public interface IHotkeyBlocker
  {
    bool IsHotkeysBlocked { get; }
  }

  /// <summary>
  /// Combines binding, native hosting, bounds and screen mapping. As an IDisposable it needs
  /// Dispose when its owner is done with it.
  /// </summary>
  public interface IHTMLNativeControl : IHtmlBindable, INativeControl, IBound, IPointToScreen, IDisposable
  {
    string Address { get; set; }

    /// <summary>
    /// htmlcontent and folderName are optional and default to null, so callers can pass only a
    /// path.
    /// </summary>
    void LoadHTML(string htmlPath, string htmlcontent = null, string folderName = null);

    void GoForward();

    void GoBack();

    /// <summary>
    /// ignoreCache selects a reload that bypasses cached content.
    /// </summary>
    void Refresh(bool ignoreCache);

    bool CanGoForwardNative { get; }

    bool CanGoBackNative { get; }

    bool AllowOpenNewWindow { get; set; }

    event Action<NativeWebBrowserEventArgs> BrowserLoaded;

    void RegisterResource(string path, Stream stream);

    /// <summary>
    /// Cookies come back through the callback, not a return value, so the result may arrive after
    /// this call returns.
    /// </summary>
    void GetCookies(string url, Action<Dictionary<string, string>> callback);

    void DeleteCookies(string url, string name);

    void SetCookie(string url, string name, string value);

    bool IsLoading { get; }

    event Action LoadHTMLFinished;

    event Action CloseByLifeSpan;

    bool ProcessLinkByExternalBrowser { get; set; }

    bool SupressHistoryForwarding { get; set; }

    void Redraw();

    void PrintContent();
  }

  public partial interface IHtmlBindable
  {
    /// <summary>
    /// Defaults: propagation is stopped unless stopPropogation is false, and the handler gets the
    /// element's "value" unless valueSource names something else.
    /// </summary>
    void AddEventHandler(
      string elementId,
      string eventName,
      JavaScriptHandler handler,
      bool stopPropogation = true,
      string valueSource = "value");

    /// <summary>
    /// Takes the same element id, event name and handler as AddEventHandler, so callers must keep
    /// the handler reference they registered.
    /// </summary>
    void RemoveEventHandler(string elementId, string eventName, JavaScriptHandler handler);

    void UpdateHtml(string elementId, HtmlAction htmlAction, string value);

    /// <summary>
    /// With parentNodeId null the template is placed by elementId alone. Position defaults to
    /// BeforeEnd.
    /// </summary>
    void InsertTemplate(
      string templateName,
      string elementId,
      string parentNodeId = null,
      HtmlInsertPosition position = HtmlInsertPosition.BeforeEnd);

    NativeJavascriptResponse GetHtmlValue(
      string elementId,
      HtmlGetValueAction htmlAction,
      string additionalParam = null);
  }

  public interface IIndicatorSupportedPlugin
  {
    void AddIndicator(IndicatorInfo info, IList<SettingItem> settings);
  }
}

namespace SimulationEnvironmentControls.Models
{
  /// <summary>
  /// A false result comes with a message in error, so callers can show why the parameters were
  /// rejected.
  /// </summary>
  public interface IValidtaeParametrs
  {
    bool IsValidParameters(out string error);
  }

  /// <summary>
  /// Disabled is 0 and therefore the value when nothing is chosen. Custom is the only member not
  /// tied to general settings.
  /// </summary>
  public enum QuoteGenerationParametersGenerationType
  {
    Disabled,
    UsingGeneralSettings,
    Custom,
  }
}

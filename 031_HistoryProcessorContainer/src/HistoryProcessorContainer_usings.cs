#pragma warning disable RCS1015 // Use nameof operator
#pragma warning disable CS1574 // warning CS1574: XML comment has cref attribute 'MainMenuPredefinedIconType' that could not be resolved
#pragma warning disable CS1573 // Parameter has no matching param tag in the XML comment
#pragma warning disable CS1572 //  XML comment has a param tag, but there is no parameter by that name
#pragma warning disable CS1591 // Compiling a module with missing XML comment for publicly visible type or member
#pragma warning disable CS1584 // XML comment has syntactically incorrect cref attribute
#pragma warning disable CS1723 // XML comment has cref attribute that refers to a type parameter

global using System;
global using System.Collections;
global using System.Collections.Generic;
global using System.Linq;
global using System.Text;

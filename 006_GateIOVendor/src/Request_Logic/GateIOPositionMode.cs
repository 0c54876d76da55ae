/*
 * Two position modes with explicit values 1 and 2, so the default 0 matches neither.
 */
using System;

namespace GateIOVendor.Request_Logic;

enum GateIOPositionMode
{
	Single = 1,
	Dual = 2
}

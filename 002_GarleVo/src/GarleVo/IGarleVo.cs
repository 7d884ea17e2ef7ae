/*
 * A COM-visible dual interface through which a client passes an IXPlmDocument to Invoke and
 * receives one back.
 */
using System;
using System.Runtime.InteropServices;
using SolmeTro;
using CalroTec;

namespace GarleVo
{
	[ComVisible(true)]
	[Guid("A13A3B6C-0F9D-4EEF-A624-E93D8551309F")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IGarleVo
	{
		IXPlmDocument Invoke(CalroTec.IXPlmDocument pInput);
	}
}

/*
 * Looks for the port's vid and pid among the numbered vid/pid entries of prefs. On a match it tags
 * the port with the board name and merges the vid subtree into prefs. It returns without change
 * for a null port, a missing id or no match.
 */
using System;

namespace Visual.Micro.Utils
{
	public class MCUPreferencesVidPidHelper
	{
		public static void setRuntimeBoardIfNotSet(MCUPreferencesMap prefs, BoardPort boardPort)
		{
			boardPort.setBoardName(prefs.get("name"));
			var lbl = " (" + boardPort.getBoardName() + ")";
			// The IndexOf check stops a repeat call from appending twice: COM3 with name Uno
			// becomes "COM3 (Uno)" only once.
			if (boardPort.getLabel().IndexOf(lbl) == -1)
				boardPort.setLabel(boardPort.getLabel() + lbl);
		}

		public static void load(MCUPreferencesMap prefs, BoardPort boardPort)
		{
		    if (boardPort == null) {
		        return;
		    }
			var vid = boardPort.getPrefs().get("vid");
			var pid = boardPort.getPrefs().get("pid");

			if (string.IsNullOrEmpty(vid) || string.IsNullOrEmpty(pid))
				return;
			var m = findVIDPIDIndex(prefs, vid.ToUpper(), pid.ToUpper());
			if (m < 0)
				return;
			setRuntimeBoardIfNotSet(prefs, boardPort);
			var sub = prefs.createSubTree("vid." + vid);
			if (sub.Count > 0)
			{
				prefs.putAll(sub);
			}
		}

		private static int findVIDPIDIndex(MCUPreferencesMap preferences, string vid, string pid)
		{
			var idx = -1;

			foreach (var m in preferences.createSubTree("vid"))
			{
				if (m.Key.Contains(".")) continue; // weird objcode entry: com.apple.product-type.application.multitflash , com.apple.product-type.application.vserial

				// Both sides are compared upper-cased, so 0x2a03 matches 0x2A03. The matching key
				// must parse as an int.
				if (vid == m.Value.ToUpper() && pid == preferences.get("pid." + m.Key).ToUpper())
				{
					idx = int.Parse(m.Key);
					break;
				}
			}

			return idx;
		}
	}
}

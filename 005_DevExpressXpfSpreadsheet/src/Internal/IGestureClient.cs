/*
 * Defines the touch contract: ManipulationTypes tags each manipulation delta as no movement,
 * horizontal pan, vertical pan or zoom, and IGestureClient receives WPF manipulation, tap and
 * touch events and answers ShouldProcessGesture.
 */
using System.Windows.Input;
namespace DevExpress.Xpf.Spreadsheet.Internal {
	public enum ManipulationTypes {
		None,
		HorizontalPan,
		VerticalPan,
		Zoom
	}
	public interface IGestureClient {
		void OnManipulationStarting(ManipulationStartingEventArgs e);
		void OnManipulationDelta(ManipulationDeltaEventArgs e, ManipulationTypes type);
		bool ShouldProcessGesture(TouchEventArgs e);
		void OnTap(TouchEventArgs e);
		void OnTouchDown(TouchEventArgs e);
		void OnTouchUp(TouchEventArgs e);
	}
}

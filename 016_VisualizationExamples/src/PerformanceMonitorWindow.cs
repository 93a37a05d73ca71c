/*
 * Shows a performance graph in a debugger visualization window and routes the base class's
 * debugger events to it. On debug start it applies the tool-window theme colors and clears the
 * graph, and each change of watched expression values is handed straight to the graph.
 */
using Visual.Micro.Debugger.Extensions;
using System.Drawing;
using System.Windows.Forms;

namespace VisualizationExamples
{
  public partial class PerformanceMonitorWindow : MicroDebugDataVisualizationControlBase
  {
    Color textCol;
    Color backCol;
    public PerformanceMonitorWindow()
    {
      InitializeComponent();
      // Subscribed after InitializeComponent so memoryUsageGraph already exists when a handler
      // runs.
      OnDebugStateChanged += onDebugStateChanged;
      OnDataExpressionValuesChanged += onExpressionValuesChanged;
      OnDebugInit += onDebugInit;
      
    }


    void initTheme(){
      // With no runtime package, only the window background turns gray; textCol, backCol and the
      // graph's colors stay unchanged.
      if (VMRuntimePackage != null) {
        textCol = VMRuntimePackage.ThemeColorToolWindowForeground;
        backCol = VMRuntimePackage.ThemeColorToolWindowBackground;
        BackColor = backCol;
        ForeColor = textCol;
        memoryUsageGraph.VMRuntimePackage = VMRuntimePackage;
        memoryUsageGraph.BackColor = BackColor;
        memoryUsageGraph.ForeColor = ForeColor;
      } else {
        BackColor = Color.Gray;
      }

    }
    private void onDebugInit(object sender, DebugInitEventArgs e)
    {

    }

    private void onExpressionValuesChanged(object sender, ExpressionValuesChangedArgs e)
    {
      memoryUsageGraph.SetData(e);
    }


    private void onDebugStateChanged(object sender, DebugStateChangedArgs e)
    {
      switch (e.DebuggerState)
      {
        case MicroDebuggerStates.DebugStart:
          // Theming and the graph reset both run again each time a debug session starts.
          initTheme();
          memoryUsageGraph.ResetData();
          break;
        default:
          break;
      }
    }

  }
}

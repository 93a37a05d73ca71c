using System;

namespace processing.app.debug {
  // Interface to communicate messages from runner
  public interface MessageConsumer {
    /// <summary>
    /// Receives one message string at a time from a runner.
    /// </summary>
    void message(String s);
  }
}

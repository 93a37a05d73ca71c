namespace processing.app.debug {
}

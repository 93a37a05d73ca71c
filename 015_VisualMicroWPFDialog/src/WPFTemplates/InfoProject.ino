void setup() {
}

void loop() {
}

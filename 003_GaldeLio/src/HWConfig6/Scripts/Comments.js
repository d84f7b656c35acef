// A comment runs to the end of its line.
/* A block comment
   spans several lines. */
